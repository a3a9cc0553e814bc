Namespace DB.LSBAct.DAT

    ''' <summary>Levels a page may require of its user.</summary>
    Public Enum UserLevelEnum
        AppUser = 1
    End Enum

End Namespace
