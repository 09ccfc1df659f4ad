' Describes IIS application pools and creates, updates, removes, starts and stops them by name
' through ServerManager. Create sets a fixed runtime and pipeline and picks the identity, while
' Update only reapplies the start mode. Start and Stop ask IIS to change state, then poll until
' the pool reports it, throwing after two minutes. WebAppPools indexes WebAppPool objects by name
' for lookup.
Imports Microsoft.Web.Administration
Imports System.Threading

Public NotInheritable Class WebAppPool
    Public Property Name As String
    Public Property Username As String

    ''' <summary>
    ''' Username holds a readable identity label from GetUsername, which is an account name only for
    ''' specific-user pools.
    ''' </summary>
    Friend Sub New(pool As ApplicationPool)
        Me.Name = pool.Name
        Me.Username = GetUsername(pool)
    End Sub

    ''' <summary>
    ''' A specific account is used only when both username and password are non-blank; if either is
    ''' blank the pool runs as NetworkService and the other value is ignored.
    ''' </summary>
    Friend Shared Sub Create(name As String,
                             Optional username As String = Nothing,
                             Optional password As String = Nothing)
        Using mgr As New ServerManager

            Dim pool = mgr.ApplicationPools.Add(name)

            ' settings
            pool.AutoStart = True
            pool.ManagedPipelineMode = ManagedPipelineMode.Integrated
            pool.ManagedRuntimeVersion = "v4.0"

            ' set application pool identity user
            If String.IsNullOrWhiteSpace(username) OrElse
               String.IsNullOrWhiteSpace(password) Then
                ' NetworkService
                pool.ProcessModel.IdentityType = ProcessModelIdentityType.NetworkService
            Else
                ' SpecificUser
                pool.ProcessModel.IdentityType = ProcessModelIdentityType.SpecificUser
                pool.ProcessModel.UserName = username
                pool.ProcessModel.Password = password
            End If

            ' start mode
            SetStartMode(pool)

            mgr.CommitChanges()

        End Using
    End Sub

    ''' <summary>
    ''' A missing pool is skipped and CommitChanges still runs.
    ''' </summary>
    Friend Shared Sub Remove(name As String)
        Using mgr As New ServerManager

            Dim pool = mgr.ApplicationPools(name)
            If pool IsNot Nothing Then
                mgr.ApplicationPools.Remove(pool)
            End If

            mgr.CommitChanges()

        End Using
    End Sub

    ''' <summary>
    ''' Reapplies only the start mode; all other pool settings stay as they are.
    ''' </summary>
    Friend Shared Sub Update(name As String)
        Using mgr As New ServerManager

            Dim pool = mgr.ApplicationPools(name)
            If pool IsNot Nothing Then
                ' start mode
                SetStartMode(pool)
            End If

            mgr.CommitChanges()

        End Using
    End Sub

    ''' <summary>
    ''' Returns at once if the pool is already started; otherwise it polls every 500 ms for up to
    ''' two minutes (about 240 checks) before throwing. A missing pool is ignored.
    ''' </summary>
    Friend Shared Sub [Start](name As String)
        Using mgr As New ServerManager

            Dim pool = mgr.ApplicationPools(name)
            If pool IsNot Nothing Then
                If pool.State = ObjectState.Started Then Exit Sub
                Dim state = pool.Start
                Dim timeout = Date.Now.Add(New TimeSpan(0, 2, 0))
                Do Until state = ObjectState.Started
                    If Date.Now > timeout Then
                        Throw New Exception("Failed to start application pool.")
                    Else
                        Thread.Sleep(500)
                        state = pool.State
                    End If
                Loop
            End If

        End Using
    End Sub

    ''' <summary>
    ''' Mirrors Start: an already stopped pool returns at once, otherwise it waits for Stopped with
    ''' the same 500 ms polling and two-minute limit.
    ''' </summary>
    Friend Shared Sub [Stop](name As String)
        Using mgr As New ServerManager

            Dim pool = mgr.ApplicationPools(name)
            If pool IsNot Nothing Then
                If pool.State = ObjectState.Stopped Then Exit Sub
                Dim state = pool.Stop
                Dim timeout = Date.Now.Add(New TimeSpan(0, 2, 0))
                Do Until state = ObjectState.Stopped
                    If Date.Now > timeout Then
                        Throw New Exception("Failed to stop application pool.")
                    Else
                        Thread.Sleep(500)
                        state = pool.State
                    End If
                Loop
            End If

        End Using
    End Sub

    ' helpers
    Private Shared Function GetUsername(pool As ApplicationPool) As String
        ' Built-in identities map to display names; only SpecificUser returns the configured
        ' account name.
        Select Case pool.ProcessModel.IdentityType
            Case ProcessModelIdentityType.ApplicationPoolIdentity
                Return "Application Pool Identity"
            Case ProcessModelIdentityType.LocalService
                Return "Local Service"
            Case ProcessModelIdentityType.LocalSystem
                Return "Local System"
            Case ProcessModelIdentityType.NetworkService
                Return "Network Service"
            Case ProcessModelIdentityType.SpecificUser
                Return pool.ProcessModel.UserName
            Case Else
                Return "(unknown)"
        End Select
    End Function

    Private Shared Sub SetStartMode(pool As ApplicationPool)
        ' Writes the start mode only when the pool element exposes a startMode attribute.
        If pool.Attributes("startMode") IsNot Nothing Then
            pool.SetAttributeValue("startMode", 1) ' AlwaysRunning
        End If
    End Sub

End Class

''' <summary>
''' Keys are compared ignoring case, so "Pool1" and "pool1" share one entry; on such duplicates the
''' later pool in the list replaces the earlier one.
''' </summary>
Friend NotInheritable Class WebAppPools
    Inherits Dictionary(Of String, WebAppPool)

    Friend Sub New(pools As List(Of WebAppPool))
        MyBase.New(StringComparer.OrdinalIgnoreCase)
        For Each pool In pools
            Me(pool.Name) = pool
        Next
    End Sub

End Class
