Namespace DB.LANROTORAct.DAT

    ''' <summary>The same sign-in checks, as DB.LSBAct.DAT.BasicData.</summary>
    Public Class BasicData
        Inherits DB.LSBAct.DAT.BasicData
    End Class

End Namespace
