' Stand-in for GetObject("winmgmts:..."), the host's WMI scripting service, which fails under Mono
' ("Cannot create ActiveX component"). Compiled into the token window, where a call to GetObject
' finds this module before Microsoft.VisualBasic's. Its ExecQuery runs the query on the WMI
' stand-in (stubs/Wmi), whose result has a Count.
Imports System.Management

Module WmiGetObject

    Public Function GetObject(ByVal PathName As String) As Object
        Return New WmiService(PathName.Substring(PathName.IndexOf(":") + 1))
    End Function

    Public Class WmiService
        Private ReadOnly m_Namespace As String

        Public Sub New(ByVal wmiNamespace As String)
            m_Namespace = wmiNamespace
        End Sub

        Public Function ExecQuery(ByVal query As String) As ManagementObjectCollection
            Return New ManagementObjectSearcher(m_Namespace, query).Get()
        End Function
    End Class
End Module
