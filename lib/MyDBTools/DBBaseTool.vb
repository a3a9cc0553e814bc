Namespace MyDBTools

    ''' <summary>Base types of the database tools.</summary>
    Public Class DBBaseTool

        ''' <summary>The parameters of one statement.</summary>
        Public Class ParameterCollection
            Inherits List(Of SqlParameter)
        End Class

    End Class

End Namespace
