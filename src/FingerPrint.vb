Imports System.Management
Imports System.Net.NetworkInformation
Imports Microsoft.Win32

''' <summary>
''' The client's fingerprint: a Guid hashed from the machine name and its network adapters' physical
''' addresses, kept in the current user's registry so that it stays the same between runs.
''' </summary>
Friend Class FingerPrint
    Private Const msRegistryKey As String = "Software\T4API"
    Private Const msRegistryValue As String = "FingerPrint"

    Private Shared msFingerPrint As String = ""

    ''' <summary> Loads the stored fingerprint, or works it out when there is none or pbRecalculate is set; pbPersist stores it. </summary>
    Public Shared Sub CalcFingerPrint(ByVal pbRecalculate As Boolean, ByVal pbPersist As Boolean)
        Dim lsFingerPrint As String = ""
        Try
            If Not pbRecalculate Then
                Using loKey As RegistryKey = Registry.CurrentUser.OpenSubKey(msRegistryKey)
                    If loKey IsNot Nothing Then lsFingerPrint = CStr(loKey.GetValue(msRegistryValue, ""))
                End Using
            End If
            If lsFingerPrint = "" Then
                Dim lsMachine As String = Environment.MachineName & "|" & String.Join("|",
                    NetworkInterface.GetAllNetworkInterfaces().Select(Function(nic) nic.GetPhysicalAddress().ToString()).OrderBy(Function(s) s))
                lsFingerPrint = Host.HashStringToGuid(lsMachine).ToString()
                If pbPersist Then
                    Using loKey As RegistryKey = Registry.CurrentUser.CreateSubKey(msRegistryKey)
                        loKey.SetValue(msRegistryValue, lsFingerPrint)
                    End Using
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine("FingerPrint::CalcFingerPrint Error: " & ex.ToString, "Error")
        End Try
        msFingerPrint = lsFingerPrint
    End Sub

    Public Shared ReadOnly Property FingerPrint As String
        Get
            Return msFingerPrint
        End Get
    End Property

    ''' <summary> Asks WMI for the computer's model; False where WMI fails. </summary>
    Public Shared Function IsVirtualMachine() As Boolean
        Try
            Using loSearcher As New ManagementObjectSearcher("SELECT Manufacturer, Model FROM Win32_ComputerSystem")
                For Each loSystem As ManagementObject In loSearcher.Get()
                    Dim lsText As String = (CStr(loSystem("Manufacturer")) & " " & CStr(loSystem("Model"))).ToUpperInvariant()
                    If lsText.Contains("VIRTUAL") OrElse lsText.Contains("VMWARE") OrElse lsText.Contains("QEMU") Then Return True
                Next
            End Using
        Catch ex As Exception
            Trace.WriteLine("FingerPrint::IsVirtualMachine WMI Error: " & ex.Message, "T4API")
        End Try
        Return False
    End Function
End Class
