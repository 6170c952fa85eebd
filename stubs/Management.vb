' Stand-in for WMI (System.Management), which Mono does not implement: the members that
' Read_VK_Orga920M calls. "Select * from Win32_SerialPort" answers the serial ports named in the
' environment variable WMI_SERIALPORTS, separated by ";", e.g. "ORGA 900 USB (COM3)".
Namespace Global.System.Management

    Public Class ManagementObjectSearcher
        Private ReadOnly Query As String

        Public Sub New(ByVal QueryString As String)
            Query = QueryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim Result As New ManagementObjectCollection
            Dim Ports As String = Environment.GetEnvironmentVariable("WMI_SERIALPORTS")
            If Query.EndsWith(" from Win32_SerialPort", StringComparison.OrdinalIgnoreCase) AndAlso Ports <> "" Then
                For Each Port As String In Ports.Split(";"c)
                    Dim Item As New ManagementObject
                    Item.Properties.Add(New PropertyData With {.Name = "Name", .Value = Port})
                    Result.Add(Item)
                Next
            End If
            Return Result
        End Function
    End Class

    Public Class ManagementObjectCollection
        Inherits Collections.Generic.List(Of ManagementObject)
    End Class

    Public Class ManagementObject
        Public ReadOnly Properties As New Collections.Generic.List(Of PropertyData)
    End Class

    Public Class PropertyData
        Public Name As String
        Public Value As Object
    End Class

End Namespace
