Namespace ToolsFun

    ''' <summary>Drop-down list helpers.</summary>
    Public Class WebDDListFun

        ''' <summary>Adds an item at the end, or inserts it at parIndex when given.</summary>
        Public Shared Sub AddItem(ByVal parItems As ListItemCollection, ByVal parValue As String, ByVal parText As String, Optional ByVal parIndex As Integer = -1)
            If parIndex < 0 Then parItems.Add(New ListItem(parText, parValue)) Else parItems.Insert(parIndex, New ListItem(parText, parValue))
        End Sub

    End Class

End Namespace
