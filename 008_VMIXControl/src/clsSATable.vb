''' <summary>
''' Keeps a column-major table: each column is a SortedList keyed "R" plus the row number, and
''' RowUpperBound is the last row index shared by all columns. AddRow splits a delimited line across
''' the columns, and AddColumns fills new columns with Nothing for every existing row so all columns
''' keep the same keys. FindRow and GetCell read back by value or by position.
''' </summary>
Public Class clsSATable
    Public Sub New()
        arrColumns(0) = New SortedList
    End Sub
    Public Sub New(ByVal Splitter As String)
        strSplitter = Splitter
        arrColumns(0) = New SortedList
    End Sub
    ''' <summary>
    ''' ColumnUpperBound is an upper bound, so passing 2 gives three columns, 0 to 2.
    ''' </summary>
    Public Sub New(ByVal Splitter As String, ByVal ColumnUpperBound As Integer)
        strSplitter = Splitter
        ReDim arrColumns(ColumnUpperBound)
        For A As Integer = 0 To arrColumns.GetUpperBound(0)
            arrColumns(A) = New SortedList
        Next
    End Sub
    Public Sub New(ByVal ColumnUpperBound As Integer)

        ReDim arrColumns(ColumnUpperBound)
        For A As Integer = 0 To arrColumns.GetUpperBound(0)
            arrColumns(A) = New SortedList
        Next
    End Sub
    Public strSplitter As String = vbTab
    'ROW IS by column, Column is by row
    ' IOW - arrColumns(0) - is the first column, where 0 = the column #
    'and arrcolumns(0)("r0") is the first row in the first column, where 0 = the row NUMBER
    Public arrColumns(0) As SortedList  'Array of columns. First dimension defines columns
    ''' <summary>
    ''' A value of -1 means no rows yet; AddRow raises it before using it as the new row's key.
    ''' </summary>
    Public RowUpperBound As Integer = -1

    Public Function AddColumns() As Boolean
        Try
            ReDim Preserve arrColumns(0 To arrColumns.GetUpperBound(0) + 1)
            arrColumns(arrColumns.GetUpperBound(0)) = New SortedList
            ' Adds one Nothing per existing row so GetCell works on old rows in the new column;
            ' with no rows the loop does nothing.
            For A As Integer = 0 To RowUpperBound
                arrColumns(arrColumns.GetUpperBound(0)).Add("R" & A, Nothing)
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function AddColumns(ByVal intNumColumnsToAdd As Integer) As Boolean
        Dim ThisColumn As Integer
        Try
            ThisColumn = arrColumns.GetUpperBound(0)
            ReDim Preserve arrColumns(0 To arrColumns.GetUpperBound(0) + intNumColumnsToAdd)
            For A As Integer = ThisColumn + 1 To arrColumns.GetUpperBound(0)
                arrColumns(A) = New SortedList
                For B As Integer = 0 To RowUpperBound
                    arrColumns(A).Add("R" & B, Nothing)
                Next
            Next A
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function AddRow(ByVal strData As String) As Boolean
        Dim ARR() As String
        Dim ARRMax As Long
        Try
            ARR = Split(strData, strSplitter)
            ARRMax = ARR.GetUpperBound(0)
            ' With columns 0 to 2, "a,b,c,d" has its "d" dropped, and "a,b" leaves column 2 as
            ' Nothing.
            If ARRMax > arrColumns.GetUpperBound(0) Then ARRMax = arrColumns.GetUpperBound(0)
            RowUpperBound = RowUpperBound + 1
            For A As Integer = 0 To arrColumns.GetUpperBound(0)
                If A <= ARRMax Then
                    arrColumns(A).Add("R" & RowUpperBound, ARR(A))
                Else
                    arrColumns(A).Add("R" & RowUpperBound, Nothing)
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function FindRow(ByVal intColumn As Integer, ByVal value As String) As Long

        If intColumn <= arrColumns.GetUpperBound(0) Then
            Dim strRowKey As String
            ' IndexOfValue gives a position in key order, not a row number, because keys sort as
            ' text ("R10" before "R2"). The key at that position gives the row, and on duplicates
            ' the first match in key order wins.
            FindRow = arrColumns(intColumn).IndexOfValue(value)
            If FindRow > -1 Then
                strRowKey = arrColumns(intColumn).GetKey(FindRow)
                If Len(strRowKey) > 0 Then
                    ' Substring(1) drops the leading "R", so key "R12" yields 12.
                    Return CInt(strRowKey.Substring(1))
                Else
                    Return -1
                End If
            Else
                Return -1
            End If
        Else
            Return -1
        End If
    End Function
    Public Function GetCell(ByVal intColumn As Integer, ByVal intRow As Integer) As Object
        ' A column past the array or a row past RowUpperBound gives Nothing rather than a lookup
        ' error.
        If intColumn <= arrColumns.GetUpperBound(0) And intRow <= RowUpperBound Then
            Return arrColumns(intColumn).Item("R" & intRow)
        Else
            Return Nothing
        End If
    End Function
End Class
