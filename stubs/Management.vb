' Stand-in for System.Management (WMI) off Windows, where Mono does not implement it and no WMI
' runs. It answers the one query that hWaitFor makes, SELECT * FROM MSFT_NetConnectionProfile in
' \\.\root\Standardcimv2, from this machine's network interfaces that are up; only the members that
' hWaitFor calls are here.

Namespace System.Management

    Public Class ManagementScope

        Public ReadOnly Path As String

        Public Sub New(ByVal Path As String)
            Me.Path = Path
        End Sub

    End Class

    Public Class SelectQuery

        Public ReadOnly QueryString As String

        Public Sub New(ByVal QueryString As String)
            Me.QueryString = QueryString
        End Sub

    End Class

    Public Class ManagementObject

        Private ReadOnly Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal Name As String)
            Properties("Name") = Name
        End Sub

        Default Public ReadOnly Property Item(ByVal PropertyName As String) As Object
            Get
                Return Properties(PropertyName)
            End Get
        End Property

    End Class

    Public Class ManagementObjectSearcher
        Implements IDisposable

        Private ReadOnly Scope As ManagementScope
        Private ReadOnly Query As SelectQuery

        Public Sub New(ByVal Scope As ManagementScope, ByVal Query As SelectQuery)
            Me.Scope = Scope
            Me.Query = Query
        End Sub

        ''' <summary>
        ''' Runs the query afresh: one connection profile for each network interface that is up.
        ''' </summary>
        Public Function [Get]() As ManagementObject()
            If Not Scope.Path.Equals("\\.\root\Standardcimv2", StringComparison.OrdinalIgnoreCase) OrElse
               Not Query.QueryString.Equals("SELECT * FROM MSFT_NetConnectionProfile", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("Invalid class: " & Query.QueryString & " in " & Scope.Path)
            End If
            Return NetworkInterface.GetAllNetworkInterfaces().Where(Function(N) N.OperationalStatus = OperationalStatus.Up).Select(Function(N) New ManagementObject(N.Name)).ToArray
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
