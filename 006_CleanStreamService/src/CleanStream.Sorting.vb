' Adds a nested enumeration to the service class that lists four sort orders. Each order sorts by
' name or by id, ascending or descending.
Imports Newtonsoft.Json, System.Runtime.Serialization.Formatters.Binary, System.Runtime.Serialization, System.IO, MulticastReceiver, System.Text.RegularExpressions, System.ComponentModel, System.Net.Sockets
Imports CleanStreamService.CleanStreamHelper, log4net, NAudio.Wave, System.Xml, System.Web, System.Threading, ccsAsio, CleanStreamService.Helpers

Partial Public Class CleanStream
    Inherits System.ServiceProcess.ServiceBase



#Region "Nested Classes"
    Public Enum Sorting
        NAME_ASC
        NAME_DESC
        ID_ASC
        ID_DESC
    End Enum
#End Region
End Class
