''' <summary>
''' Lets the user pick a source for a numbered destination and routes it over the first LWRP port.
''' When the form loads, the grid is filled from DataMod.SourceAddresses, with names taken from
''' DataMod.SourceNames by matching ID. SetLocations preselects the row whose stream address matches
''' the current source, which only works once the grid has rows. It also parses the destination
''' number. The Take button or a double-click sends a DST command built from the selected row.
''' </summary>
Public Class frmSourceSelector
    ''' <summary>
    ''' Column indexes shared by rowf and the grid cells, so rowf's slot order must match the grid's
    ''' column order.
    ''' </summary>
    Const COLLOCID As Integer = 0
    Const COLLOCNAME As Integer = 1
    Const COLLOCDESCRIPTION As Integer = 2
    Const COLLOCLOCATION As Integer = 3
    Const COLLOCSTREAMADDRESS As Integer = 4
    Const COLLOCCHANNELNUMBER As Integer = 5

    ''' <summary>
    ''' Destination number parsed by SetLocations; while it stays 0, TakeRoute sends nothing.
    ''' </summary>
    Dim intDest As Integer
    Dim strCurrentSource As String

    Private Sub frmSourceSelector_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim rowf(5) As String
        Dim i As Integer
        Dim j As Integer
        Dim lrow As Long

        ' SourceAddresses columns 1–4 supply ID, location, stream address and channel; name and
        ' description come from the SourceNames row whose column 1 equals that ID.
        For i = 0 To DataMod.SourceAddresses.RowUpperBound
            ' rowf is reused for every row, so it is cleared to keep the previous row's values
            ' from carrying over.
            For j = rowf.GetLowerBound(0) To rowf.GetUpperBound(0)
                rowf(j) = Nothing
            Next
            rowf(COLLOCID) = (DataMod.SourceAddresses.GetCell(1, i))
            rowf(COLLOCLOCATION) = (DataMod.SourceAddresses.GetCell(2, i))
            rowf(COLLOCSTREAMADDRESS) = (DataMod.SourceAddresses.GetCell(3, i))
            rowf(COLLOCCHANNELNUMBER) = (DataMod.SourceAddresses.GetCell(4, i))

            lrow = DataMod.SourceNames.FindRow(1, rowf(COLLOCID))
            If lrow > -1 Then
                rowf(COLLOCNAME) = (DataMod.SourceNames.GetCell(2, lrow))
                rowf(COLLOCDESCRIPTION) = (DataMod.SourceNames.GetCell(3, lrow))
            Else
                rowf(COLLOCNAME) = Nothing
                rowf(COLLOCDESCRIPTION) = Nothing
            End If

            ' Rows without an ID are left out of the grid.
            If rowf(COLLOCID) <> Nothing Then
                DataGridSources.Rows.Add(rowf)
            End If
        Next
    End Sub

    Private Sub butCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butCancel.Click
        Me.Close()
    End Sub

    Private Sub butTake_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butTake.Click
        TakeRoute()
        Me.Close()
    End Sub

    Friend Sub SetLocations(ByVal SourceLoc As String, ByVal DestLoc As String)
        Dim i As Integer
        Dim args() As String

        If SourceLoc <> Nothing Then
            args = Split(SourceLoc)
            If IsIPAddress(args(0)) Then
                strCurrentSource = args(0)

                For i = 0 To DataGridSources.Rows.Count - 1
                    If DataGridSources.Rows(i).Cells(COLLOCSTREAMADDRESS).Value = strCurrentSource Then
                        DataGridSources.Rows(i).Selected = True
                        Exit For
                    End If
                Next
            Else
                strCurrentSource = Nothing
            End If
        Else
            strCurrentSource = Nothing
        End If

        ' A DestLoc such as "OUT_12" sets intDest to 12; with no underscore or a non-numeric
        ' second part, intDest keeps its earlier value.
        args = Split(DestLoc, "_")
        If args.GetUpperBound(0) > 0 Then
            If IsNumeric(args(1)) Then
                intDest = args(1)
            End If
        End If
    End Sub
    Private Sub TakeRoute()
        Dim strStreamAddress As String
        Dim strName As String

        If intDest > 0 Then
            If DataGridSources.SelectedRows.Count > 0 Then
                strStreamAddress = DataGridSources.SelectedRows(0).Cells(COLLOCSTREAMADDRESS).Value

                ' For a row with no stream address, a command is sent only if its ID is "0", which
                ' sets an empty ADDR.
                If strStreamAddress = Nothing Then
                    If DataGridSources.SelectedRows(0).Cells(0).Value = "0" Then
                        arrLWRPPorts(0).SendData("DST " & intDest & " ADDR:""""" & vbCrLf, -1)
                    End If
                Else
                    strName = DataGridSources.SelectedRows(0).Cells(COLLOCNAME).Value
                    arrLWRPPorts(0).SendData("DST " & intDest & " ADDR:""" & strStreamAddress & " <" & strName & ">""" & vbCrLf, -1)
                End If
            End If
        End If
    End Sub
    Private Sub DataGridSources_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGridSources.DoubleClick
        TakeRoute()
        ' Closed once the grid's DoubleClick has run: closing inside it disposes the grid it still uses.
        BeginInvoke(New MethodInvoker(AddressOf Close))
    End Sub
End Class
