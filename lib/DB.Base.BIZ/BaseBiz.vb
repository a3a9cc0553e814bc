Namespace DB.Base.BIZ

    ''' <summary>Basic business rules.</summary>
    Public Class BaseBiz

        ''' <summary>Western date (text or Date) to ROC date text (2024/05/01 to 113/05/01); "" when not a date.</summary>
        Public Shared Function WDateToCDate(ByVal parDate As Object) As String
            If Not IsDate(parDate) Then Return ""
            Dim d As Date = CDate(parDate)
            Return (d.Year - 1911) & "/" & d.Month.ToString("00") & "/" & d.Day.ToString("00")
        End Function

    End Class

    ''' <summary>Lets pages that import only this namespace call WDateToCDate unqualified.</summary>
    Public Module BaseBizFun
        ''' <summary>See BaseBiz.WDateToCDate.</summary>
        Public Function WDateToCDate(ByVal parDate As Object) As String
            Return BaseBiz.WDateToCDate(parDate)
        End Function
    End Module

End Namespace
