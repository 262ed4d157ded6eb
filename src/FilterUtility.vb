Imports System.Text

''' <summary>Filters the rows of a table by the text typed into a textbox</summary>
Friend Class FilterUtility

    Private m_Table As DataTable

    ''' <summary>From now on each change of the textbox's text filters the rows of the table's default view</summary>
    Friend Shared Sub RegisterFilter(ByVal piTextBox As TextBox, ByVal piTable As DataTable)
        Dim loFilter As New FilterUtility
        loFilter.m_Table = piTable
        AddHandler piTextBox.TextChanged, AddressOf loFilter.TextChangedHandler
    End Sub

    ''' <summary>Shows the rows where any column contains the text; LIKE ignores case as the table does</summary>
    Private Sub TextChangedHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim loText As New StringBuilder
        Dim loFilter As New StringBuilder

        ' quotes are doubled, wildcards and brackets are bracketed so they match as plain text
        For Each lChar As Char In CType(sender, TextBox).Text
            If "'"c = lChar Then
                loText.Append("''")
            ElseIf "[]*%".IndexOf(lChar) >= 0 Then
                loText.Append("[").Append(lChar).Append("]")
            Else
                loText.Append(lChar)
            End If
        Next

        ' an empty text leaves the filter empty, which shows all rows
        If loText.Length > 0 Then
            For Each loColumn As DataColumn In m_Table.Columns
                If loFilter.Length > 0 Then
                    loFilter.Append(" OR ")
                End If
                loFilter.AppendFormat("[{0}] LIKE '*{1}*'", loColumn.ColumnName, loText)
            Next
        End If

        m_Table.DefaultView.RowFilter = loFilter.ToString()
    End Sub

End Class
