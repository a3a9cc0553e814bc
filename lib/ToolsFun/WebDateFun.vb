Namespace ToolsFun

    ''' <summary>Date text of the pages.</summary>
    Public Module WebDateFun

        ''' <summary>ROC date text (113/05/01) to western date text (2024/05/01); Nothing when not a date. parType 0 (the only form used) gives yyyy/MM/dd.</summary>
        Public Function StrToDate(ByVal parDate As String, Optional ByVal parType As Integer = 0) As String
            Dim p() As String = Trim(parDate & "").Split("/"c, "-"c, "."c)
            If p.Length <> 3 Then Return Nothing
            Try
                Dim d As New Date(CInt(p(0)) + 1911, CInt(p(1)), CInt(p(2)))
                Return d.ToString("yyyy\/MM\/dd", Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

    End Module

End Namespace
