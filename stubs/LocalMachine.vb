' Stand-in for the COM class Shell.LocalMachine that the licence check creates with CreateObject:
' there is no COM here, so CreateObject finds this class by its ProgId. It gives this machine's name.
Namespace Shell
    <System.Runtime.InteropServices.ProgId("Shell.LocalMachine")>
    Public Class LocalMachine
        Public ReadOnly Property MachineName() As String
            Get
                Return System.Environment.MachineName
            End Get
        End Property
    End Class
End Namespace
