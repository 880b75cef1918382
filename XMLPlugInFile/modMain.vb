''' <summary>
''' Writes an add-in manifest file into a fixed subfolder of the machine-wide common application
''' data folder, pointing four command entries at NordeRel.dll in a chosen directory. Main works out
''' that directory from the command line, or uses the executable's folder, then calls WriteXMLFile.
''' WriteXMLFile asks DirectoryExists to find or create the target folder before writing anything.
''' Errors travel back through the module-level errormsg, passed ByRef, and Main reports the outcome
''' on the console, pausing for a key only when writing fails.
''' </summary>
Module modMain
    ''' <summary>
    ''' Set only by WriteXMLFile through its ByRef parameter, and read by Main only after a False
    ''' return.
    ''' </summary>
    Dim errormsg As String
    ''' <summary>
    ''' Create XMLplugin file 'CydeRen.addin' 
    ''' </summary>
    ''' <params name="args"> Command line args - Root directory to be used 
    '''                         if not supplied then will use Appplication directory </params>
    Sub Main(ByVal args() As String)
        Dim ZenleLixXDir As String = ""

        'Console info.
        If UBound(args) >= 0 Then
            Dim last As Integer = UBound(args)
            ZenleLixXDir = ""
            ' Arguments are rejoined with single spaces so that an unquoted path containing
            ' spaces, which arrives split into several arguments, becomes one path again; for
            ' example "C:\My" and "Tools\" become "C:\My Tools\", and after the trim and separator
            ' check below, "C:\My Tools".
            For i As Integer = 0 To last
                ZenleLixXDir = ZenleLixXDir & " " & args(i)
            Next
            ' The loop puts a space before the first piece as well, and Trim removes it.
            ZenleLixXDir = Trim(ZenleLixXDir)
            ' A trailing backslash (or the platform's own separator) is dropped because the manifest
            ' appends "\NordeRel.dll" to this path. A lone "\" is kept, since Len must exceed 1.
            If Len(ZenleLixXDir) > 1 AndAlso (Right(ZenleLixXDir, 1) = "\" OrElse Right(ZenleLixXDir, 1) = IO.Path.DirectorySeparatorChar) Then
                ZenleLixXDir = Mid(ZenleLixXDir, 1, Len(ZenleLixXDir) - 1)
            End If
        Else
            ' With no arguments the manifest points at the folder holding this executable.
            ZenleLixXDir = My.Application.Info.DirectoryPath
        End If

        Console.Title = "NordeRel --- Adding XML plugin file" 'This is the text you want in the title
        Console.WriteLine("***** START *****")
        Console.WriteLine(" >> Writing XML file...")

        ' errormsg carries meaning only when this returns False.
        If WriteXMLFile(ZenleLixXDir, errormsg) Then
            Console.WriteLine(" >> Done!   ")
            Console.ResetColor()
            Console.WriteLine("***** END   *****")
        Else
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine(" >> Failed!   ")
            Console.WriteLine(" >>" & errormsg)
            Console.Beep()
            Console.ResetColor()
            Console.WriteLine("***** END   *****")
            ' Waits for a key only on failure, so the red message can still be read before the
            ' window closes; success exits straight away.
            Console.ReadKey()
        End If
    End Sub

    ''' <summary>
    ''' Write to CydeRen.addin file
    ''' </summary>
    ''' <params name="intialpath"> Root path where files copied from
    ''' <params name="errormsg"> Any error messeges </params>
    '''<returns>Successs or failure </returns >
    Private Function WriteXMLFile(ByVal intialpath As String, ByRef errormsg As String) As Boolean
        Try
            ' FullPath starts as the machine-wide common application data folder. Once
            ' DirectoryExists has ensured the subfolder exists, the manifest file name is appended
            ' to it.
            Dim FullPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            Dim DirPath As String = intialpath
            If DirectoryExists(FullPath) Then
                FullPath = FullPath & "\Autodesk\Revit\Addins\2019\CydeRen.addin"
                ' Append is False, so any existing manifest is overwritten; the parameterless
                ' UTF8Encoding writes no byte order mark.
                Dim sw As New System.IO.StreamWriter(Trim(FullPath), False, New System.Text.UTF8Encoding)
                Console.WriteLine(" >>   " & FullPath)
                ' Chr(34) is a double quote, giving attribute values such as version="1.0" in the
                ' declaration.
                sw.WriteLine("<?xml version=" + Chr(34) + "1.0" + Chr(34) + " encoding=" + Chr(34) + "utf-8" + Chr(34) + " standalone=" + Chr(34) + "no" + Chr(34) + "?>")
                sw.WriteLine("<RevitAddIns>")
                sw.WriteLine("  <AddIn Type=" & Chr(34) & "Command" & Chr(34) & ">")
                ' DirPath is inserted unchanged, so the separator trimming in Main is what keeps
                ' this path from holding a doubled backslash.
                sw.WriteLine("  <Assembly>" & DirPath & "\NordeRel.dll</Assembly>")
                ' The four AddIn entries differ only in AddInId, FullClassName and Text; every
                ' other line is repeated in each.
                sw.WriteLine("  <AddInId>CB874490-D764-4B85-8A5F-D5C5B9D1107A</AddInId>")
                sw.WriteLine("  <FullClassName>NordeRel.ExportNewEtabsCommand</FullClassName>")
                sw.WriteLine("  <Text>Export to Create New ETABS SAFE or SAP2000 Model...</Text>")
                sw.WriteLine("  <VisibilityMode>NotVisibleWhenNoActiveDocument</VisibilityMode>")
                sw.WriteLine("  <VisibilityMode>NotVisibleInFamily</VisibilityMode>")
                sw.WriteLine("  <LanguageType>Unknown</LanguageType>")
                sw.WriteLine("  <VendorId>CSIX</VendorId>")
                sw.WriteLine("  <VendorDescription>LormeRo Inc, www.alrirex.com</VendorDescription>")
                sw.WriteLine("</AddIn>")

                sw.WriteLine("<AddIn Type=" & Chr(34) & "Command" & Chr(34) & ">")
                sw.WriteLine("  <Assembly>" & DirPath & "\NordeRel.dll</Assembly>")
                sw.WriteLine("  <AddInId>C3BC807D-0BEA-4971-B69B-B49796120995</AddInId>")
                sw.WriteLine("  <FullClassName>NordeRel.ExportEtabsCommand</FullClassName>")
                sw.WriteLine("  <Text>Export to Update Existing ETABS SAFE or SAP2000 Model...</Text>")
                sw.WriteLine("  <VisibilityMode>NotVisibleWhenNoActiveDocument</VisibilityMode>")
                sw.WriteLine("  <VisibilityMode>NotVisibleInFamily</VisibilityMode>")
                sw.WriteLine("  <LanguageType>Unknown</LanguageType>")
                sw.WriteLine("  <VendorId>CSIX</VendorId>")
                sw.WriteLine("  <VendorDescription>LormeRo Inc, www.alrirex.com</VendorDescription>")
                sw.WriteLine("</AddIn>")

                sw.WriteLine("  <AddIn Type=" & Chr(34) & "Command" & Chr(34) & ">")
                sw.WriteLine("  <Assembly>" & DirPath & "\NordeRel.dll</Assembly>")
                sw.WriteLine("  <AddInId>89F7AB6D-05AB-4b3e-97BD-6BB96030E96D</AddInId>")
                sw.WriteLine("  <FullClassName>NordeRel.clsZENLELIXNewModel</FullClassName>")
                sw.WriteLine("  <Text>Import to Create New Revit Project from ETABS SAFE or SAP2000...</Text>")
                sw.WriteLine("  <VisibilityMode>NotVisibleWhenNoActiveDocument</VisibilityMode>")
                sw.WriteLine("  <VisibilityMode>NotVisibleInFamily</VisibilityMode>")
                sw.WriteLine("  <LanguageType>Unknown</LanguageType>")
                sw.WriteLine("  <VendorId>CSIX</VendorId>")
                sw.WriteLine("  <VendorDescription>LormeRo Inc, www.alrirex.com</VendorDescription>")
                sw.WriteLine("</AddIn>")

                sw.WriteLine("<AddIn Type=" & Chr(34) & "Command" & Chr(34) & ">")
                sw.WriteLine("  <Assembly>" & DirPath & "\NordeRel.dll</Assembly>")
                sw.WriteLine("  <AddInId>ECC8D01F-5175-4b9e-85BB-F7290E639050</AddInId>")
                sw.WriteLine("  <FullClassName>NordeRel.UpdateRevitFromEtabsCommand</FullClassName>")
                sw.WriteLine("  <Text>Import to Update Existing Revit Project from ETABS SAFE or SAP2000...</Text>")
                sw.WriteLine("  <VisibilityMode>NotVisibleWhenNoActiveDocument</VisibilityMode>")
                sw.WriteLine("  <VisibilityMode>NotVisibleInFamily</VisibilityMode>")
                sw.WriteLine("  <LanguageType>Unknown</LanguageType>")
                sw.WriteLine("  <VendorId>CSIX</VendorId>")
                sw.WriteLine("  <VendorDescription>LormeRo Inc, www.alrirex.com</VendorDescription>")
                sw.WriteLine("</AddIn>")
                sw.WriteLine("</RevitAddIns>")
                ' Close flushes the buffered text to the file; an exception thrown before this
                ' point leaves the writer open.
                sw.Close()
                Return True
            Else
                ' Reached only when the folder is still missing after DirectoryExists tried to
                ' create it.
                errormsg = "Unable to find and create directory '" & Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Autodesk\Revit\Addins\2019'."
                Return False
            End If
        Catch ex As Exception
            ' Any I/O failure ends here with the exception's message, including one raised inside
            ' DirectoryExists while creating folders.
            errormsg = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Find or Add Directories
    ''' </summary>
    ''' <params name="XMLFIleName"> Root directory - sub directories created if needed
    ''' </params name="xmlFilename">
    ''' <returns>Successs or failure </returns >
    Private Function DirectoryExists(ByVal XMLFIleName As String) As Boolean
        Dim ThisDir As String
        Dim ThisFileInfo As IO.DirectoryInfo
        ' The parameter is a base folder, not a file name, and the fixed subfolder path is
        ' appended to it.
        ThisDir = XMLFIleName & "\Autodesk\Revit\Addins\2019"
        If System.IO.Directory.Exists(ThisDir) Then
            Return True
        Else
            ' CreateDirectory also creates every missing intermediate folder, and it throws rather
            ' than returns when it cannot, so the False branch below is rarely the way a failure
            ' shows up.
            ThisFileInfo = System.IO.Directory.CreateDirectory(ThisDir)
            If ThisFileInfo.Exists Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

End Module
