'*****************************************************
' WMI (GetObject("winmgmts:")) の代替 (stand-in)
' このマシンでは Microsoft.VisualBasic の GetObject がエラー 429 (ActiveX コンポーネントを作成できません) で
' 失敗するため、同じ名前空間のこの GetObject が先に見つかる。ExecQuery は Win32_NetworkAdapter の代わりに
' このマシンの実際のネットワークアダプタ (MAC アドレスがあり、ループバック以外) を返す。
'*****************************************************
Module WmiStandIn

    Function GetObject(Optional ByVal PathName As String = Nothing, Optional ByVal [Class] As String = Nothing) As Object
        Return New WmiService
    End Function

End Module

Public Class WmiService

    Public Function ExecQuery(ByVal query As String) As List(Of WmiNetworkAdapter)
        Dim adapters As New List(Of WmiNetworkAdapter)
        For Each nic As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            Dim bytes As Byte() = nic.GetPhysicalAddress().GetAddressBytes()
            If nic.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Loopback AndAlso bytes.Length > 0 Then
                adapters.Add(New WmiNetworkAdapter With {.MACAddress = String.Join(":", bytes.Select(Function(b) b.ToString("X2")))})
            End If
        Next
        Return adapters
    End Function

End Class

Public Class WmiNetworkAdapter
    Public Property MACAddress As String
End Class
