' Writes one AutoDeskModel to an already open file with sequential FilePut calls, so the byte
' layout is set purely by call order. It writes the version number and version text, four flags
' and thirteen element counts, then each category's elements from index 1 to its count. Code that
' reads this data back must use the same order and the same types, because the counts written
' first tell it how many elements follow in each category.
Option Strict Off
Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI


Partial Module modVer3
    ''' <summary>
    ''' fn must be a file number opened in Random or Binary mode, since FilePut writes only to files
    ''' opened that way.
    ''' </summary>
    Public Sub SaveAutoDeskModel(ByRef AutoDeskModel As S_AutoDeskModel, ByVal fn As Integer)
        Dim str As strString
        Dim i As Integer

        FilePut(fn, AutoDeskModel.VersionNo)

        ' Copying the text into a strString means the version is written with that structure's
        ' layout rather than as a bare String.
        str.textValue = AutoDeskModel.Version
        FilePut(fn, str)

        FilePut(fn, AutoDeskModel.ModelAvailable)
        FilePut(fn, AutoDeskModel.IsRevitModelAvailable)
        FilePut(fn, AutoDeskModel.IsUpdatingETABSModel)
        FilePut(fn, AutoDeskModel.SelectedObjectOnly)

        ' All counts come before any element data, and each loop below runs from 1 to its count,
        ' so a count of zero writes nothing for that category.
        FilePut(fn, AutoDeskModel.NumberRevitLevels)
        FilePut(fn, AutoDeskModel.NumberRevitLines)
        FilePut(fn, AutoDeskModel.NumberRevitWalls)
        FilePut(fn, AutoDeskModel.NumberRevitGrids)
        FilePut(fn, AutoDeskModel.NumberRevitFloors)
        FilePut(fn, AutoDeskModel.NumberRevitFootings)
        FilePut(fn, AutoDeskModel.NumberRevitArcs)
        FilePut(fn, AutoDeskModel.NumberRevitMaterials)
        FilePut(fn, AutoDeskModel.NumberRevitLoadCases)
        FilePut(fn, AutoDeskModel.NumberRevitLoadCombos)
        FilePut(fn, AutoDeskModel.NumberRevitPointLoads)
        FilePut(fn, AutoDeskModel.NumberRevitLineLoads)
        FilePut(fn, AutoDeskModel.NumberRevitAreaLoads)

        ' Each level is written with its StoryObjectNo entry at the same index.
        For i = 1 To AutoDeskModel.NumberRevitLevels
            FilePut(fn, AutoDeskModel.RevitLevels(i))
            FilePut(fn, AutoDeskModel.StoryObjectNo(i))
        Next i

        For i = 1 To AutoDeskModel.NumberRevitLines
            FilePut(fn, AutoDeskModel.RevitLines(i))
            ' After each element a zero Integer is written, giving it the same
            ' element-then-Integer shape as a level record.
            FilePut(fn, CInt(0))
        Next i

        For i = 1 To AutoDeskModel.NumberRevitWalls
            FilePut(fn, AutoDeskModel.RevitWalls(i))
            FilePut(fn, CInt(0))
        Next i

        For i = 1 To AutoDeskModel.NumberRevitGrids
            FilePut(fn, AutoDeskModel.RevitGrids(i))
            FilePut(fn, CInt(0))
        Next i

        For i = 1 To AutoDeskModel.NumberRevitFloors
            FilePut(fn, AutoDeskModel.RevitFloors(i))
            FilePut(fn, CInt(0))
        Next i

        For i = 1 To AutoDeskModel.NumberRevitFootings
            FilePut(fn, AutoDeskModel.RevitFootings(i))
            FilePut(fn, CInt(0))
        Next i

        ' Arcs are written with no trailing Integer, so their records are shorter than those of
        ' every other category.
        For i = 1 To AutoDeskModel.NumberRevitArcs
            FilePut(fn, AutoDeskModel.RevitArcs(i))
        Next i

        For i = 1 To AutoDeskModel.NumberRevitMaterials
            FilePut(fn, AutoDeskModel.RevitMaterials(i))
            FilePut(fn, CInt(0))
        Next i

        For i = 1 To AutoDeskModel.NumberRevitLoadCases
            FilePut(fn, AutoDeskModel.RevitLoadCases(i))
            FilePut(fn, CInt(0))
        Next i

        For i = 1 To AutoDeskModel.NumberRevitLoadCombos
            FilePut(fn, AutoDeskModel.RevitLoadCombos(i))
            FilePut(fn, CInt(0))
        Next i

        For i = 1 To AutoDeskModel.NumberRevitPointLoads
            FilePut(fn, AutoDeskModel.RevitPointLoads(i))
            FilePut(fn, CInt(0))
        Next i

        For i = 1 To AutoDeskModel.NumberRevitLineLoads
            FilePut(fn, AutoDeskModel.RevitLineLoads(i))
            FilePut(fn, CInt(0))
        Next i

        For i = 1 To AutoDeskModel.NumberRevitAreaLoads
            FilePut(fn, AutoDeskModel.RevitAreaLoads(i))
            FilePut(fn, CInt(0))
        Next i
    End Sub

End Module
