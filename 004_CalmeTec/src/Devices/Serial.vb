Imports System.Management

Imports System.Windows.Forms


Namespace Devices
Public Class Serial

    ''' <summary>
    ''' Returns the MAC of the first adapter with a NetConnectionStatus value. Concatenating with ""
    ''' turns a missing value into "", so those adapters are skipped. Per-adapter errors are
    ''' ignored, and "" is returned if nothing matches.
    ''' </summary>
    Public Shared Function MACAddress() As String

        Dim mc As ManagementObject
        Dim moc As ManagementObjectCollection
        Dim mac As String
        Dim wmi As New ManagementObjectSearcher("Select * From Win32_NetworkAdapter")
        moc = wmi.Get
        mac = ""

        For Each mc In moc
            Try
                If Not ("" & mc.Item("NetConnectionStatus") = "") Then
                    mac = mc("MACAddress")
                    Exit For
                End If
            Catch ex As Exception

            End Try
        Next

        Return mac
    End Function

    ''' <summary>
    ''' Returns the first non-empty physical media serial, trimmed, or "" when none has one.
    ''' </summary>
    Public Shared Function GetHDSerialPhysical() As String


        'cerco il SerialNumber del primo disco fisico


        Dim oWMIQ As New ManagementObjectSearcher("SELECT * FROM Win32_PhysicalMedia")
        Dim ret As String = ""
        For Each oManObj As ManagementObject In oWMIQ.Get()

            If Not (oManObj("SerialNumber") Is Nothing) AndAlso _
               oManObj("SerialNumber") <> "" Then

                ret = oManObj("SerialNumber")
                Exit For
            End If
        Next

        Return ret.Trim()
    End Function

    ''' <summary>
    ''' Always reads drive C:. The volume serial is assigned at format time, so it changes if the
    ''' volume is reformatted.
    ''' </summary>
    Public Shared Function GetHDSerialLogical() As String

        'indirizzo il bootstrap (disco C:)


        Dim oLD As New ManagementObject("Win32_LogicalDisk.DeviceID=""C:""")
        Dim oPDC As PropertyData

        oPDC = oLD.Properties("VolumeSerialNumber")
        Dim serial As String = oPDC.Value.ToString

        Return serial
    End Function

    ''' <summary>
    ''' Only the first processor instance is used; other instances on the machine are ignored.
    ''' </summary>
    Public Shared Function GetCPUID() As String
        Dim sProccessorId As String = String.Empty

        Dim mc As New ManagementClass("Win32_Processor")

        ' otteniamo tutte le istanze della classe Win32_Processor
        Dim moc As ManagementObjectCollection = mc.GetInstances()

        ' per ognuna ricaviamo il Processor-ID
        For Each mo As ManagementObject In moc

            ' prendiamo il primo processore ed il gioco è fatto.
            If sProccessorId = String.Empty Then _
                sProccessorId = mo.Properties("ProcessorId").Value.ToString()

        Next

        Return sProccessorId
    End Function

    'GetHDSerialPhysicalCrypted(): stringa cifrata
    Public Shared Function GetHDSerialPhysicalCrypted() As String
        'criptazione del seriale fisico dell’HD
        Return Crypto.Encrypt(GetHDSerialPhysical())
    End Function

    'GetHDSerialLogicalCrypted(): stringa cifrata
    Public Shared Function GetHDSerialLogicalCrypted() As String
        'criptazione del seriale logico dell’HD
        Return Crypto.Encrypt(GetHDSerialLogical())
    End Function

    ''' <summary>
    ''' Each Crypted variant calls its plain getter, so it behaves the same way on empty values or
    ''' errors.
    ''' </summary>
    Public Shared Function GetCPUIDCrypted() As String
        'criptazione dell’ID del processore
        Return Crypto.Encrypt(GetCPUID())
    End Function
End Class

End Namespace
