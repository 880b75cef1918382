' Collects report entries in memory during a session and writes them as one XML document beside
' the log file. OpenXMLFile derives the path from modLogFile.LogFileName, creates the writer,
' resets the in-memory list and seeds it with the control-information entry. Callers then select
' or create a main entry with XMLMainElementAdd and attach messages to it with XMLAddChildNode,
' which groups repeated messages and gathers their element IDs. No content is written until
' WriteXMLElements runs, and CloseXMLFile must follow it to close the writer. The module-level
' list and current index are shared by all these methods.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.Xml

Module modXMLWriter

    'This module is intended to:
    'write a detailed report about what was processed in Revit currently: which beams, in which order... warnings produced by this extraction.
    'untill now, this information is lost at the end of the session in CydeRen
    'the structure will be simple:
    'Main
    'Control-Information
    'Warnings: for future
    'Excluded-Elements
    'Excluded-Element: has warning attribute, id and message
    'Excluded-Columns
    'Excluded-Column
    'Excluded-Beams
    'Excluded-Beam
    'Undefined-Types
    'Undefined-Element: attributes: id, FamilyType, message
    'Unsupported-Custom-Objects
    'Custom-Objects-Length: has attributes: length
    'Unsupported-Slabs
    'Unsupported-Slab-Openings
    'Miscellanenous
    'Warning: has attributes: nature, id, message


#Region "Instance of XMLDocument and XMLElements and Nodes"


    ''' <summary>
    ''' Same path and name as the log file with the extension replaced by xml, e.g. a log named
    ''' run.log gives run.xml. It is set on every OpenXMLFile call, even when the writer cannot be
    ''' created.
    ''' </summary>
    Friend XMLFileName As String

    Private wWriter As XmlTextWriter

    Friend XMLMainElements As List(Of strXMLMainElement)
    ''' <summary>
    ''' Index into XMLMainElements that XMLAddChildNode writes to. It starts at 0, which after
    ''' OpenXMLFile is the Control-Information entry, until XMLMainElementAdd selects another.
    ''' </summary>
    Private CurrentXMLMainElement As Integer

    ''' <summary>
    ''' True only after the writer was created; WriteXMLElements and CloseXMLFile do nothing while
    ''' it is False. CloseXMLFile does not reset it.
    ''' </summary>
    Friend XMLFileOpened As Boolean = False

    ''' <summary>
    ''' Must run before the other methods here, since it creates both the writer and the list they
    ''' use. On failure the user is told, the flag stays False and the list keeps its previous
    ''' state.
    ''' </summary>
    Friend Sub OpenXMLFile()
        XMLFileOpened = False
        XMLFileName = Path.ChangeExtension(modLogFile.LogFileName, "xml")
        Try
            ' XmlTextWriter creates or overwrites the file at this point, so a report from an
            ' earlier run with the same log name is replaced.
            wWriter = New XmlTextWriter(XMLFileName, Encoding.UTF8)
        Catch ex As Exception
            MessageBox.Show("The file " & XMLFileName & " cannot be written out.")
            Return
        End Try
        XMLFileOpened = True
        InitializeXMLElements()
        XMLAddControlNode()
    End Sub

    ''' <summary>
    ''' Writes the whole in-memory tree in one pass: a Main root, then one element per main entry in
    ''' insertion order. Attributes are written as child elements, not XML attributes, followed by
    ''' the child nodes and finally the entry's Value as text, or 0 when it is empty. The writer
    ''' stays open on success; on any exception it is closed and the rest is dropped.
    ''' </summary>
    Friend Sub WriteXMLElements()

        Dim count As Integer
        Dim ctr As Integer
        If wWriter Is Nothing Or Not XMLFileOpened Then Return
        If XMLMainElements Is Nothing Then Return
        Try
            wWriter.WriteStartDocument()
            ' Uses a 12-hour clock with no AM/PM marker, e.g. 15:04:05 is written as 03:04:05.
            wWriter.WriteComment("Created at " & DateTime.Now.ToString("hh:mm:ss"))
            wWriter.WriteStartElement(GetXMLFriendlyName("Main"))
            count = XMLMainElements.Count - 1
            For ctr = 0 To count
                ' An entry with no children, no attributes and no value is left out, so a main
                ' entry that was selected but never received a message does not appear.
                If XMLMainElements(ctr).ChildNodes.Count = 0 And _
                    XMLMainElements(ctr).Attributes.Count = 0 And _
                    String.IsNullOrEmpty(XMLMainElements(ctr).Value) Then
                    Continue For
                End If
                With XMLMainElements(ctr)
                    ' Names pass through GetXMLFriendlyName, so Control-Information becomes
                    ' ControlInformation in the file.
                    wWriter.WriteStartElement(GetXMLFriendlyName(.Name))
                    ' The SortedDictionary yields keys in sorted order, not the order given, so
                    ' the control attributes come out as the two Current-Revit-Structure ones
                    ' (Build before Version), then the two CydeRen ones, each with hyphens
                    ' stripped.
                    For Each kvp As KeyValuePair(Of String, String) In .Attributes
                        wWriter.WriteElementString(GetXMLFriendlyName(kvp.Key), GetXMLFriendlyText(kvp.Value))
                    Next
                    For Each curChild As strXMLChildNode In .ChildNodes
                        Call WriteOneChild(curChild)
                    Next
                    ' The value is written after the child elements, so it ends up as text at the
                    ' end of the element.
                    If .Value <> "" Then
                        wWriter.WriteValue(GetXMLFriendlyText(.Value))
                    Else
                        wWriter.WriteValue(GetXMLFriendlyText("0"))
                    End If
                    wWriter.WriteEndElement() 'the .Name
                End With
            Next
            wWriter.WriteEndElement() 'the Main
            wWriter.WriteEndDocument()
        Catch ex As Exception
            wWriter.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Emits one message group: an element named after the node (Warning1, Warning2, ...) holding
    ''' an element named by the nature with the message as text and, when IDs were recorded, an
    ''' Element-List with them joined by commas.
    ''' </summary>
    Friend Sub WriteOneChild(ByVal node As strXMLChildNode)
        Try
            With node
                wWriter.WriteStartElement(GetXMLFriendlyName(.Name)) 'start of node
                ' The nature is used unchanged as the element name, so it must already be a valid
                ' XML name. The writer escapes the message text itself.
                wWriter.WriteElementString(.nature, .msg)
                ' The SortedSet enumerates ascending without duplicates, and the separator goes
                ' after all but the last ID, so IDs added as 30, 5, 12, 5 produce 5, 12, 30.
                If .RevitElementID.Count > 0 Then
                    Dim listlUB As String = ""
                    Dim ctr As Integer = 0
                    For Each lngID As Integer In .RevitElementID
                        ctr += 1
                        If ctr < .RevitElementID.Count Then
                            listlUB &= lngID & ", "
                        Else
                            listlUB &= lngID
                        End If

                    Next
                    wWriter.WriteElementString(GetXMLFriendlyName("Element-List"), GetXMLFriendlyText(listlUB))
                End If
                wWriter.WriteEndElement() 'end of node
            End With
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Closes and releases the writer; XMLFileOpened stays True, but the Nothing check makes a
    ''' second call return early.
    ''' </summary>
    Friend Sub CloseXMLFile()
        If wWriter Is Nothing Or Not XMLFileOpened Then Return
        Try
            wWriter.Close()
            wWriter = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Replaces any previous list, so reopening discards entries collected since the last open.
    ''' </summary>
    Private Sub InitializeXMLElements()
        XMLMainElements = New List(Of strXMLMainElement)
    End Sub

    ''' <summary>
    ''' Seeds the first main entry; it is index 0 because OpenXMLFile calls this right after
    ''' creating an empty list. Its Value is empty, so it is written with the text 0.
    ''' </summary>
    Private Sub XMLAddControlNode()
        Dim someNames As New List(Of String) From {
             "CydeRen-Revit-Structure-API-Version",
             "CydeRen-Revit-Structure-API-Build",
             "Current-Revit-Structure-Version",
             "Current-Revit-Structure-Build"}
        Dim someValues As New List(Of String) From {
             "2019.0",
             RevitDBUtils.RevitBuild(),
             CurrentRevitRelease,
             CurrentRevitBuild}
        Call XMLMainElementAdd("Control-Information", "", 4, someNames, someValues)
    End Sub

    'Add new Main node to the List of MainNodes.
    'if it already exists, make this the current one.
    Friend Sub XMLMainElementAdd(ByVal Name As String, ByVal Value As String, Optional ByVal NumberAttributes As Integer = 0, Optional ByVal AttributesNames As List(Of String) = Nothing, Optional ByVal AttributesValues As List(Of String) = Nothing)
        ' Matching is by exact, case-sensitive name with a linear search. When an entry already
        ' exists only the current index moves; the Value and attribute lists passed in are
        ' ignored. Requires the list created by OpenXMLFile.
        Dim ctr As Integer = 0
        Dim found As Boolean
        Dim count As Integer = XMLMainElements.Count - 1
        For ctr = 0 To count
            If XMLMainElements(ctr).Name = Name Then
                found = True
                CurrentXMLMainElement = ctr
                Exit For
            End If
        Next

        If Not found Then
            XMLMainElements.Add(New strXMLMainElement(Name, AttributesNames, AttributesValues, Value))
            CurrentXMLMainElement = XMLMainElements.Count - 1
        End If
    End Sub

    'add a new message to the current node. If it already exists, update the attribute with how many times the message appeared
    Friend Sub XMLAddChildNode(ByVal nature As String, ByVal message As String, ByVal ElementId As Integer)
        ' Messages are grouped by the pair of nature and text: a repeat adds its ID to the
        ' existing group instead of making a new node. An ElementId of 0 means no element, and an
        ' ID already in the set is not added twice.
        Dim found As Boolean
        If XMLMainElements Is Nothing Then Return
        ' Writes into whichever entry XMLMainElementAdd last selected; before any such call that
        ' is the control entry at index 0.
        With XMLMainElements(CurrentXMLMainElement)
            For Each item As strXMLChildNode In .ChildNodes
                found = False
                If item.nature = nature AndAlso item.msg = message Then
                    If ElementId <> 0 Then
                        item.RevitElementID.Add(ElementId)
                    End If
                    found = True
                    Exit For
                End If
            Next
            If Not found Then
                ' Str puts a leading space before positive numbers and Trim removes it, so with
                ' three existing children the new node is named Warning4.
                Dim sNodeName As String = "Warning" & Trim(Str(XMLMainElements(CurrentXMLMainElement).ChildNodes.Count + 1))
                Dim newChild As New strXMLChildNode(sNodeName, nature, message)
                XMLMainElements(CurrentXMLMainElement).ChildNodes.Add(newChild)
                If ElementId <> 0 Then
                    newChild.RevitElementID.Add(ElementId)
                End If
            End If
        End With

    End Sub

    ''' <summary>
    ''' Builds the result character by character, dropping the listed punctuation, brackets, quotes
    ''' and spaces and keeping everything else, e.g. Excluded-Beam becomes ExcludedBeam.
    ''' </summary>
    Private Function GetXMLFriendlyName(ByVal inText As String) As String
        'replaces a few characters in the text message for the XML standard
        Dim total As Integer = Len(inText)
        Dim ctr As Integer = 0
        Dim curChar As String
        Dim RetStr As String = ""

        For ctr = 1 To total
            curChar = Mid(inText, ctr, 1)
            Select Case curChar
                Case "&" : RetStr &= ""
                Case "<" : RetStr &= ""
                Case ">" : RetStr &= ""
                Case "+" : RetStr &= ""
                Case "-" : RetStr &= ""
                Case "/" : RetStr &= ""
                Case "\" : RetStr &= ""
                Case "%" : RetStr &= ""
                Case "^" : RetStr &= ""
                Case "!" : RetStr &= ""
                Case "@" : RetStr &= ""
                Case "#" : RetStr &= ""
                Case "*" : RetStr &= ""
                Case "=" : RetStr &= ""
                Case "~" : RetStr &= ""
                Case "`" : RetStr &= ""
                Case "," : RetStr &= ""
                Case "_" : RetStr &= ""
                Case "." : RetStr &= ""
                Case "?" : RetStr &= ""
                Case "[" : RetStr &= ""
                Case "]" : RetStr &= ""
                Case "{" : RetStr &= ""
                Case "}" : RetStr &= ""
                Case "|" : RetStr &= ""
                Case ":" : RetStr &= ""
                Case ";" : RetStr &= ""
                Case "'" : RetStr &= ""
                Case """" : RetStr &= ""
                Case "(" : RetStr &= ""
                Case ")" : RetStr &= ""
                Case " " : RetStr &= ""
                Case Else : RetStr &= curChar
            End Select
        Next
        Return RetStr
    End Function

    ''' <summary>
    ''' Replaces &amp;, the double quote, &lt; and &gt; with entity text and copies every other
    ''' character, e.g. a&lt;b becomes a&amp;lt;b before it reaches the writer.
    ''' </summary>
    Private Function GetXMLFriendlyText(ByVal inText As String) As String
        Dim total As Integer = Len(inText)
        Dim ctr As Integer = 0
        Dim curChar As String
        Dim RetStr As String = ""

        For ctr = 1 To total
            curChar = Mid(inText, ctr, 1)
            Select Case curChar
                Case "&" : RetStr &= "&amp;"
                Case """" : RetStr &= "&quote;"
                Case "<" : RetStr &= "&lt;"
                Case ">" : RetStr &= "&gt;"
                Case Else : RetStr &= curChar
            End Select
        Next
        Return RetStr
    End Function

    ''' <summary>
    ''' Counts message groups across all main entries, not occurrences: five reports with the same
    ''' nature and message but different IDs add 1. Requires the list created by OpenXMLFile.
    ''' </summary>
    Friend Function GetTotalWarningsInXML() As Integer
        GetTotalWarningsInXML = 0

        Dim count As Integer = XMLMainElements.Count - 1
        Dim ctr As Integer = 0
        For ctr = 0 To count
            GetTotalWarningsInXML += XMLMainElements(ctr).ChildNodes.Count
        Next

    End Function

#End Region

#Region "New classes"

    ''' <summary>
    ''' One group of identical messages in a main entry; Name is the generated WarningN tag, nature
    ''' becomes the inner element name and msg its text.
    ''' </summary>
    Friend Class strXMLChildNode
        Friend Name As String
        Friend nature As String
        Friend msg As String

        ''' <summary>
        ''' IDs of the elements that produced this message, kept unique and ascending.
        ''' </summary>
        Friend RevitElementID As SortedSet(Of Integer)

        Friend Sub New(ByVal n As String, ByVal nt As String, ByVal m As String)
            Name = n
            nature = nt
            msg = m
            RevitElementID = New SortedSet(Of Integer)
        End Sub
    End Class

    ''' <summary>
    ''' One top-level report section, found by Name. Attributes is sorted by key, and Value is
    ''' written as text after the children.
    ''' </summary>
    Friend Class strXMLMainElement
        Friend Name As String
        Friend Value As String
        Friend Attributes As SortedDictionary(Of String, String)
        Friend ChildNodes As List(Of strXMLChildNode)

        Friend Sub New(ByVal n As String, ByVal attNames As List(Of String), ByVal attVals As List(Of String), ByVal v As String)
            ChildNodes = New List(Of strXMLChildNode)
            Name = n
            Attributes = New SortedDictionary(Of String, String)

            ' Attributes are stored only when both lists exist and have the same length; otherwise
            ' none are kept. A repeated name keeps the last value.
            If attNames IsNot Nothing AndAlso attVals IsNot Nothing Then
                If attNames.Count = attVals.Count Then
                    'all future main nodes will contain this attributes
                    Dim count As Integer = attNames.Count - 1
                    Dim ctr As Integer = 0
                    For ctr = 0 To count
                        Attributes(attNames(ctr)) = attVals(ctr)
                    Next
                End If
            End If

            'all future main nodes will contain this proprieties (at the moment)
            Value = v
        End Sub
    End Class

#End Region

End Module
