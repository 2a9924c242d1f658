' Carries two string values, Ip and Addr, marked for Newtonsoft.Json object serialization.
Imports Newtonsoft.Json

<JsonObject>
Friend Class IpInfo
    Property Ip As String
    Property Addr As String
End Class
