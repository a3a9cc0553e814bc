Namespace DB.ActToOldAcc.BIZ

    ''' <summary>The same accounting-system vouchers, as DB.BaseSql.DAT.PayVisaToAccData.</summary>
    Public Class PayVisaToAccData
        Inherits DB.BaseSql.DAT.PayVisaToAccData
    End Class

End Namespace
