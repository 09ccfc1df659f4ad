<Collection("IIS")>
Public Class WebAppPoolTests

    ''' <summary>
    ''' Reloads the host file on every call, so it sees what the last WebAppPool call saved. Single
    ''' throws if the pool is absent or listed twice.
    ''' </summary>
    Private Shared Function Pool(iis As Iis, name As String) As XElement
        Return iis.ReadHost().<system.applicationHost>.<applicationPools>.<add>.Single(Function(e) e.@name = name)
    End Function

    <Fact>
    Public Sub CreateWithOrWithoutAnAccountThenRemove()
        Dim iis As New Iis({})

        WebAppPool.Create("custom", "svc", "secret")
        ' With no password, the pool is expected to fall back to the NetworkService identity and
        ' to store no user name.
        WebAppPool.Create("nopassword", "svc")

        Dim custom = Pool(iis, "custom")
        ' startMode is expected as the number "1", not a mode name.
        Assert.Equal({"true", "Integrated", "v4.0", "1"},
                     {custom.@autoStart, custom.@managedPipelineMode, custom.@managedRuntimeVersion, custom.@startMode})
        Assert.Equal({"SpecificUser", "svc", "secret"},
                     {custom.<processModel>.@identityType, custom.<processModel>.@userName, custom.<processModel>.@password})
        Dim fallback = Pool(iis, "nopassword")
        Assert.Equal("NetworkService", fallback.<processModel>.@identityType)
        Assert.Null(fallback.<processModel>.@userName)
        Using mgr As New ServerManager
            Assert.Equal("svc", New WebAppPool(mgr.ApplicationPools("custom")).Username)
            ' For the fallback pool, Username is expected to be "Network Service" with a space,
            ' although the stored identityType has none.
            Assert.Equal("Network Service", New WebAppPool(mgr.ApplicationPools("nopassword")).Username)
        End Using

        WebAppPool.Remove("custom")

        Using mgr As New ServerManager
            ' Looking up a removed pool by name is expected to give Nothing, not to throw.
            Assert.Null(mgr.ApplicationPools("custom"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateSetsTheStartModeOfAnExistingPool()
        Dim iis As New Iis({<add name="crm"/>})

        ' The pool had only a name before this call, so the startMode asserted below must come
        ' from Update.
        WebAppPool.Update("crm")

        Assert.Equal("1", Pool(iis, "crm").@startMode)
    End Sub

    <Fact>
    Public Sub StopThenStart()
        Dim iis As New Iis({<add name="crm"/>})

        WebAppPool.Stop("crm")
        Using mgr As New ServerManager
            Assert.Equal(ObjectState.Stopped, mgr.ApplicationPools("crm").State)
        End Using

        ' State is read through a new manager after each call, so it reflects what Stop and Start
        ' saved to the file.
        WebAppPool.Start("crm")
        Using mgr As New ServerManager
            Assert.Equal(ObjectState.Started, mgr.ApplicationPools("crm").State)
        End Using

        ' An unknown pool is left alone.
        WebAppPool.Start("missing")
    End Sub

End Class
