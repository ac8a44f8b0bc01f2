Namespace Net.Sap
''' <summary>
''' Cached copy of one named, versioned list, kept as a table of string columns. Clone gives an
''' independent copy of the name, version, timestamp and cells.
''' </summary>
Public Class CachedGetList
    Implements ICloneable

    Private strName As String = "DefaultListName"
    Private strVersion As String = ""
    Private tblData As New DataTable()
    ''' <summary>
    ''' Starts at construction time. Ingest_FromSAP resets it and Clone copies the source value.
    ''' ToXML does not write it, so a list read back from XML gets its load time.
    ''' </summary>
    Private dtoLastUpdated As DateTimeOffset = DateTimeOffset.Now

#Region "Properties"
    Public ReadOnly Property Name() As String
        Get
            Return strName
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return strVersion
        End Get
    End Property

    Public ReadOnly Property LastUpdated() As DateTimeOffset
        Get
            Return dtoLastUpdated
        End Get
    End Property

    ''' <summary>
    ''' Same value as RowCount: each member is one row.
    ''' </summary>
    Public ReadOnly Property MemberCount() As Integer
        Get
            Return tblData.Rows.Count
        End Get
    End Property

    Public ReadOnly Property RowCount() As Integer
        Get
            Return tblData.Rows.Count
        End Get
    End Property

#End Region

#Region "Methods"

#Region "Export Functions as strings and XML"
    ''' <summary>
    ''' Returns a List of strings, representing all of the cells in a given column
    ''' </summary>
    ''' <param name="columnName">The name of the desired column</param>
    ''' <returns>A generic list of strings</returns>
    Public Function GetColumn(ByVal columnName As String) As List(Of String)
        Dim lstReturns As New List(Of String)
        Dim tmpItm As String
        ' An unknown column gives an empty list instead of throwing. DBNull cells come out as "".
        If Not tblData.Columns(columnName) Is Nothing Then
            For Each itm As DataRow In tblData.Rows
                tmpItm = itm.Item(columnName).ToString()
                lstReturns.Add(tmpItm)
            Next
        End If
        Return lstReturns
    End Function

    ''' <summary>
    ''' Returns all of the rows present in the cached SAP object list.
    ''' </summary>
    Public Function GetRows() As List(Of List(Of String))
        Dim lstReturns As New List(Of List(Of String))
        Dim lstTemp As List(Of String)
        For Each row As DataRow In tblData.Rows
            lstTemp = New List(Of String)()
            For Each col As DataColumn In tblData.Columns
                ' Null cells become "" so every inner list has exactly one entry per column, in
                ' header order.
                If Not row.IsNull(col.ColumnName) Then
                    lstTemp.Add(CStr(row(col.ColumnName)))
                Else
                    lstTemp.Add("")
                End If
            Next
            lstReturns.Add(lstTemp)
        Next

        Return lstReturns
    End Function

    ''' <summary>
    ''' Returns a copy of the rows of the cached SAP object list as an ADO row collection
    ''' </summary>
    Public Function GetDataRows() As DataRowCollection
        ' The rows belong to a new table, so changing them leaves the cache untouched.
        Dim tmpTable As New DataTable()

        For Each col As DataColumn In tblData.Columns
            tmpTable.Columns.Add(col.ColumnName)
        Next

        For Each row As DataRow In tblData.Rows
            tmpTable.Rows.Add(row.ItemArray)
        Next

        Return tmpTable.Rows
    End Function

    ''' <summary>
    ''' Returns the column headers for the cached SAP object list
    ''' </summary>
    Public Function GetHeaders() As List(Of String)
        Dim lstReturns As New List(Of String)
        For Each itm As DataColumn In tblData.Columns
            lstReturns.Add(itm.ColumnName)
        Next
        Return lstReturns
    End Function

    ''' <summary>
    ''' Clones the cached list
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return CachedGetList.Clone(Me)
    End Function

    Public Function GetRows_Filtered(ByVal filterColumn As String, ByVal filterValue As String) As CachedGetList
        Dim tmpList As New CachedGetList()
        ' Headers are copied even when nothing matches. The result keeps the default name and an
        ' empty version.
        Me.GetHeaders.ForEach(Sub(itm) tmpList.tblData.Columns.Add(itm))

        If tblData.Columns.Contains(filterColumn) Then
            For Each row As DataRow In tblData.Rows

                ' This uses the VB Like pattern, so "A*" matches "ABC" and "A?" matches "AB". A
                ' plain value must match the whole cell.
                If row.Item(filterColumn).ToString Like filterValue Then
                    tmpList.tblData.Rows.Add(row.ItemArray)
                End If
            Next
        End If

        Return tmpList
    End Function

    ''' <summary>
    ''' Cast the cached table out as an XML Element
    ''' </summary>
    Public Function ToXML() As XElement
        Return CachedGetList.ToXML(Me)
    End Function
#End Region

#Region "Shared Methods"
    ''' <summary>
    ''' Parses a "LISTVERSION type version" string to extract the list type and version number.
    ''' </summary>
    ''' <param name="input">String to parse (matching "LISTVERSION type version")</param>
    ''' <returns>Dictionary Entry containing Key= type and Value= version</returns>
    Public Shared Function ParseListVersion(ByVal input As String, Optional predicate As String = "ListVersion") As DictionaryEntry
        ' Example: "BeginList MATERIALS 3" gives start 0+9+1=10 and last space 19, so Key is
        ' "MATERIALS" and Value is "3". The version is whatever follows the last space, so the
        ' type may contain spaces. With fewer parts the substring length goes negative and throws.
        Dim strTrimmed As String = input.Trim(CChar(" "), Chr(13), Chr(10))
        Dim intFound As Integer = strTrimmed.IndexOf(predicate + " ", StringComparison.OrdinalIgnoreCase)
        Dim intStart As Integer = intFound + predicate.Length + 1
        Dim intEnd As Integer = strTrimmed.LastIndexOf(" ")
        Dim type As String = strTrimmed.Substring(intStart, intEnd - intStart)
        ' This keeps the leading space. The trim below removes it.
        Dim version As String = strTrimmed.Substring(intEnd)

        Dim returnResults As New DictionaryEntry(type.Trim(" "c, Chr(13), Chr(10)), version.Trim(" "c, Chr(13), Chr(10)))

        Return returnResults
    End Function

    ''' <summary>
    ''' Builds a cached sap list object from a data blob ingested from SAP.
    ''' </summary>
    ''' <param name="data">Blob to ingest and convert into a cached object</param>
    ''' <returns>A new CachedGetList</returns>
    Public Shared Function Ingest_FromSAP(ByVal data As String) As CachedGetList
        ' Expected layout: a "BeginList type version" line, then one tab-separated header line,
        ' then one CRLF line per row, optionally ending with an "EndList" line.
        Dim localData As String = data.Trim(" "c, Chr(13), Chr(10))
        Dim returnList As New CachedGetList()

        Dim strTypeVersion As String
        Dim strHeaderRow As String
        Dim strContent As String
        Dim tmpArray As String()
        Dim tmpCol As Integer

        Dim listVersion As DictionaryEntry
        Dim listBegin As Integer = localData.IndexOf("BeginList ", StringComparison.OrdinalIgnoreCase)
        Dim listFirstCrlf As Integer = localData.IndexOf(vbCrLf)
        Dim headerFstart As Integer = listFirstCrlf + 2
        Dim headerFfinish As Integer = localData.IndexOf(vbCrLf, headerFstart)
        Dim contentFstart As Integer = headerFfinish + 2
        ' EndList only counts at the start of a line, because the CRLF in front of it is part of
        ' the search.
        Dim listEnd As Integer = localData.IndexOf(vbCrLf & "EndList", StringComparison.OrdinalIgnoreCase)
        Dim contentLength As Integer = listEnd - contentFstart

        ' Without BeginList the result has no rows, keeps the default name and only gets a fresh
        ' timestamp.
        If listBegin > -1 Then
            ' If EndList is missing, the content runs to the end of the text.
            If listEnd = -1 Then
                listEnd = localData.Length
                contentLength = listEnd - contentFstart
            End If

            strTypeVersion = localData.Substring(listBegin, listFirstCrlf - listBegin)
            strHeaderRow = localData.Substring(headerFstart, headerFfinish - headerFstart)
            If contentLength > 0 Then
                strContent = localData.Substring(contentFstart, contentLength)
            Else
                strContent = ""
            End If

            listVersion = CachedGetList.ParseListVersion(strTypeVersion, "BeginList")

            returnList.strName = CStr(listVersion.Key)
            returnList.strVersion = CStr(listVersion.Value)


            ' A repeated header name makes Columns.Add throw DuplicateNameException.
            For Each itm As String In strHeaderRow.Split(CChar(vbTab))
                returnList.tblData.Columns.Add(itm)
            Next

            tmpCol = 0
            If strContent.Length > 0 Then
                ' StringSplitOptions.None keeps blank lines, so each blank line becomes a row with
                ' one empty cell.
                For Each rowData As String In strContent.Split({vbCrLf}, StringSplitOptions.None)
                    tmpArray = (rowData.Split(CChar(ControlChars.Tab)))
                    ' Extra cells get columns Unknown0, Unknown1 and so on. The counter spans the
                    ' whole list, so names are not reused. Short rows leave their trailing cells
                    ' null.
                    While tmpArray.Count > returnList.tblData.Columns.Count
                        returnList.tblData.Columns.Add("Unknown" & tmpCol)
                        tmpCol += 1
                    End While

                    returnList.tblData.Rows.Add(tmpArray)
                Next
            End If
        End If

        returnList.dtoLastUpdated = DateTimeOffset.Now

        Return returnList
    End Function

    ''' <summary>
    ''' Generates a Cached SAP list from an XML Element blob.
    ''' </summary>
    ''' <param name="source">XElement blob to ingest</param>
    ''' <returns>New CachedGetList</returns>
    Public Shared Function Ingest_FromXML(ByVal source As XElement) As CachedGetList
        Dim returnList As New CachedGetList()

        ' Any other root name, compared case-sensitively, gives an empty list.
        If source.Name = "GetList" Then
            If source.HasAttributes Then
                For Each attrib As XAttribute In source.Attributes
                    Select Case attrib.Name
                        Case "type"
                            returnList.strName = attrib.Value
                        Case "version"
                            returnList.strVersion = attrib.Value
                    End Select
                Next
            End If

            If source.HasElements Then
                Dim headerRow = source.Element("Header")
                If headerRow IsNot Nothing Then
                    Ingest_FromXML_Headers(headerRow, returnList.tblData)
                End If

                ' Only ListItem children become rows. Header is optional, and without it columns
                ' come only from the Unknown names.
                For Each row In source.Elements("ListItem")
                    Ingest_FromXML_Row(row, returnList.tblData)
                Next
            End If


        End If

        Return returnList
    End Function

    ''' <summary>
    ''' Retrieves headers from an XElement and adds them as columns for a datatable.
    ''' </summary>
    ''' <param name="source">Xelement blob containing the headers.</param>
    ''' <param name="table">Datatable to add the Columns to.</param>
    Private Shared Sub Ingest_FromXML_Headers(ByVal source As XElement, ByRef table As DataTable)
        If source.Name = "Header" AndAlso source.HasElements Then
            For Each col In source.Elements("FieldName")
                table.Columns.Add(col.Value)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds a Row to a datatable from an XElement blob.
    ''' </summary>
    ''' <param name="source">XElement blob containing the row.</param>
    ''' <param name="table">Datatable to add the Elements to.</param>
    Private Shared Sub Ingest_FromXML_Row(ByVal source As XElement, ByRef table As DataTable)
        Dim itmList As New List(Of String)
        Dim intColCnt As Integer = 0
        If source.Name = "ListItem" AndAlso source.HasElements Then
            For Each col In source.Elements("FieldValue")
                itmList.Add(col.Value)
            Next

            ' A ListItem without any FieldValue is skipped, not stored as an empty row.
            If itmList.Count > 0 Then
                ' Cells beyond the current column count get extra columns before the row is added.
                While itmList.Count > table.Columns.Count
                    If Not table.Columns.Contains("Unknown" & intColCnt) Then
                        table.Columns.Add("Unknown" & intColCnt)
                    End If
                    intColCnt += 1
                End While

                table.Rows.Add(itmList.ToArray())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cast a cached List to XML
    ''' </summary>
    ''' <param name="source">Cached list to cast.</param>
    Public Shared Function ToXML(ByRef source As CachedGetList) As XElement

        Dim xGetList As XElement
        Dim xHdrNames As XElement

        ' Output uses the same GetList, Header and ListItem names that Ingest_FromXML reads back.
        xGetList = <GetList type="" version=""></GetList>
        With xGetList
            .@type = source.Name
            .@version = source.Version

            xHdrNames = New XElement("Header")
            For Each col As DataColumn In source.tblData.Columns
                xHdrNames.Add(New XElement("FieldName") With {.Value = col.ColumnName})
            Next
            .Add(xHdrNames)

            For Each row As DataRow In source.tblData.Rows
                Dim xListItem As XElement = New XElement("ListItem")
                For Each col As DataColumn In source.tblData.Columns
                    ' Null cells are written as empty values so each ListItem lines up with the
                    ' headers.
                    If Not row.IsNull(col.ColumnName) Then
                        xListItem.Add(New XElement("FieldValue") With {.Value = CStr(row(col.ColumnName))})
                    Else
                        xListItem.Add(New XElement("FieldValue") With {.Value = ""})
                    End If
                Next
                .Add(xListItem)
            Next

        End With

        Return xGetList
    End Function

#End Region

#Region "Conversion between DataTable Rows in a DataTable Collection"
    ''' <summary>
    ''' Cells are copied through GetRows, so null cells become "" in the copy.
    ''' </summary>
    Public Shared Function Clone(ByRef source As CachedGetList) As CachedGetList
        Dim returnList As New CachedGetList()
        With returnList
            .strName = source.Name()
            .strVersion = source.Version()
            .dtoLastUpdated = source.LastUpdated

            For Each col As String In source.GetHeaders()
                .tblData.Columns.Add(col)
            Next

            For Each row As List(Of String) In source.GetRows()
                .tblData.Rows.Add(row.ToArray())
            Next
        End With
        Return returnList
    End Function

#End Region

#End Region

End Class
End Namespace
