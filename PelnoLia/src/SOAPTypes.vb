' Data types of the web service that only the client proxy (WelteVo) holds as well; same XML names as there.
<Xml.Serialization.XmlType(Namespace:="http://solnedex.net/bmdghost")>
Public Class BusyTask
    Public TaskType As String
    Public State As TaskState2
End Class

<Xml.Serialization.XmlType(Namespace:="http://solnedex.net/bmdghost")>
Public Class Lohnzettel
    Public ZEITRAUM As String
    Public ART As String
    Public ARBNEHMER_SOZ_STELLUNG As String
    Public ARBNEHMER_BESCHAEFT As String
    Public AUSZSTELLE_NAME As String
    Public Data() As LohnzettelData
End Class

<Xml.Serialization.XmlType(Namespace:="http://solnedex.net/bmdghost")>
Public Class LohnzettelData
    Public Legende As String
    Public KZ As String
    Public Betrag As String
End Class
