' Shows each record of a keyed dictionary as a stacked panel for editing, then writes each panel's
' edited request back under its key when OK is clicked. ShowPageList must run first, because it
' stores the dictionary that cmdOK_Click updates.
Namespace App.Spreadsheets
Partial Class PageOrderDialog
    Private records As Dictionary(Of String, LinkRecord)
    Public Function ShowPageList(items As Dictionary(Of String, LinkRecord)) As System.Windows.Forms.DialogResult
        records = items

        Dim alternate As Boolean = False

        Me.Text = Me.Text & StringTables.StringTable.GetString86() & records.Count.ToString & StringTables.StringTable.GetString87()

        Dim i As Integer
        ' Records are added last-first and the row labels count down, so each label still matches
        ' the record's place in the dictionary. For example, with 3 records the last is added
        ' first and labelled 3, and the first is labelled 1.
        For Each record As LinkRecord In records.Values.Reverse
            Dim ct As New ExcelSourcePanel
            ct.Request = record
            pnUcs.Controls.Add(ct)
            ct.Dock = DockStyle.Top
            ct.lbRowNumber.Text = records.Count - i
            ct.BorderStyle = BorderStyle.FixedSingle

            ' The first panel added is light gray, and the colours alternate from there.
            If alternate Then
                ct.BackColor = Color.White
            Else
                ct.BackColor = Color.LightGray
            End If
            alternate = Not alternate
            i += 1
        Next

        Return Me.ShowDialog
    End Function
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Dim index As Integer
        ' Panels come back in the order they were added, so index 0 is the last record and
        ' Count-1-index finds its key. With 3 records, panel 0 writes the key at position 2.
        For Each ct As ExcelSourcePanel In pnUcs.Controls
            ct.SaveSettings(sender, e)
            Dim key As String = records.Keys(records.Count - 1 - index)
            records(key) = ct.Request
            index += 1
        Next
    End Sub
End Class
End Namespace
