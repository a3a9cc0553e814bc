' Namespaces and types the pages import but take nothing from; declared so that their Imports resolve.
Namespace DB.FDP.DAT : Public Class Marker : End Class : End Namespace
Namespace DB.FDP.BIZ : Public Class Marker : End Class : End Namespace
Namespace DB.Cash.BIZ : Public Class Marker : End Class : End Namespace
Namespace DB.BasicData.BIZ : Public Class Marker : End Class : End Namespace
Namespace Wordnum : Public Class Marker : End Class : End Namespace
Namespace Itemnum : Public Class Marker : End Class : End Namespace
Namespace ToolsFun
    Public Class WebDataGridFun : End Class
    Public Class TDate : End Class
    Public Class DbLoad : End Class
End Namespace
