Namespace Global.ToolsFun
    Public Class WebDDListFun
        ''' <summary>
        ''' Fills the list afresh from the table's first two columns (value, text). With firstText an
        ''' item with that text and an empty value comes first and is selected.
        ''' </summary>
        Public Shared Sub SetItems(ByVal list As DropDownList, ByVal table As DataTable _
                , Optional ByVal firstText As String = Nothing _
                , Optional ByVal selectValue As String = Nothing _
                , Optional ByVal appendFlag As Boolean = False _
                , Optional ByVal showValueFlag As Boolean = False)
            list.Items.Clear()
            If firstText <> Nothing Then AddItem(list.Items, "", firstText)
            For Each row As DataRow In table.Rows
                AddItem(list.Items, row(0) & "", row(1) & "")
            Next
            If list.Items.Count > 0 Then list.SelectedIndex = 0
        End Sub

        Public Shared Sub AddItem(ByVal items As ListItemCollection, ByVal value As Object, ByVal text As Object)
            items.Add(New ListItem(text & "", value & ""))
        End Sub

        ''' <summary>The index of the item with that value, -1 when none.</summary>
        Public Shared Function FindIdx(ByVal items As ListItemCollection, ByVal value As Object) As Integer
            Return items.IndexOf(items.FindByValue(value & ""))
        End Function
    End Class
End Namespace
