' Supplies a Revit family-load callback that lets loading continue when the family already exists
' in the document.
Imports Autodesk.Revit.DB

Module modImport
    
    Class continueloadingfamilyclass
        Implements IFamilyLoadOptions
        
        Friend Function OnFamilyFound( _
                    ByVal familyInUse As Boolean, _
                    ByRef overwriteParameterValues As Boolean _
                    ) As Boolean Implements Autodesk.Revit.DB.IFamilyLoadOptions.OnFamilyFound
            ' Returns True whatever familyInUse is, and leaves overwriteParameterValues as it was
            ' passed in.
            OnFamilyFound = True
        End Function

        Friend Function OnSharedFamilyFound( _
                    ByVal sharedFamily As Family, _
                    ByVal familyInUse As Boolean, _
                    ByRef source As FamilySource, _
                    ByRef overwriteParameterValues As Boolean _
                    ) As Boolean Implements Autodesk.Revit.DB.IFamilyLoadOptions.OnSharedFamilyFound
            ' Shared families get the same answer, and source and overwriteParameterValues keep
            ' the values they came in with.
            OnSharedFamilyFound = True
        End Function
    End Class
End Module
