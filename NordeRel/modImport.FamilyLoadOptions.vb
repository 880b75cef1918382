' Answers each Revit prompt about an already loaded family or shared family with True, so a family
' load goes on without asking the user.
Option Explicit On

Partial Module modImport

    Friend Class continueloadingfamilyclass
        Implements Autodesk.Revit.DB.IFamilyLoadOptions

        Friend Function OnFamilyFound(
           ByVal familyInUse As Boolean,
           ByRef overwriteParameterValues As Boolean) _
           As Boolean _
           Implements Autodesk.Revit.DB.IFamilyLoadOptions.OnFamilyFound

            ' True lets the load continue; overwriteParameterValues keeps whatever value Revit
            ' passed in.
            Return True

        End Function

        Friend Function OnSharedFamilyFound(
           ByVal sharedFamily As Autodesk.Revit.DB.Family,
      ByVal familyInUse As Boolean, ByRef source As Autodesk.Revit.DB.FamilySource,
           ByRef overwriteParameterValues As Boolean) _
           As Boolean _
           Implements Autodesk.Revit.DB.IFamilyLoadOptions.OnSharedFamilyFound

            ' Nested shared families are also accepted, and source is left as passed.
            Return True

        End Function

    End Class

End Module
