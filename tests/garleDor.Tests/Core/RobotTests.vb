Imports garleDor.Abstracts
Imports Xunit

' The robot tree (root, groups, robots) is kept in the layout and in the ROBOT store: a group's
' title carries its symbol, and the root remembers the robots whose fills still wait for prices.
Public Class RobotTests
    <Fact>
    Public Sub TheRobotTreeComesBackFromItsLayout()
        Dim root As New RobotGroupRoot("Robot Root")
        Dim g As New RobotGroup("Scalper")
        ' The lower-case symbol comes back upper-cased ahead of the group's name in the reloaded
        ' title.
        g.SettingsGroup.Symbol = "msft"
        root.Add(g)
        Dim r As New Robot("Buyer")
        r.SettingsLocal.Priority = RobotLocalConfiguration.EnumRobotPriority.High
        g.Add(r)
        ' After the reload, HasOrderlistBindingsPending is true only if this GUID list survives
        ' SaveLayout and LoadLayout.
        root.ListOfRobotsThatRequireAlignmentwithLiveOrderList.Add(r.ItemGUID)

        Dim layout As New XElement("Layout")
        root.SaveLayout(layout)
        Dim back As New RobotGroupRoot
        ' Loading into a bare root rebuilds the groups and robots and points each robot's Root at
        ' the loading root, as the Assert.Same below checks.
        back.LoadLayout(layout)

        Assert.Equal("MSFT - Scalper", back.Items.Single.Title)
        Dim r2 = back.FindByGUID(r.ItemGUID)
        Assert.Equal("Buyer", r2.Title)
        Assert.Equal(RobotLocalConfiguration.EnumRobotPriority.High, r2.SettingsLocal.Priority)
        Assert.Same(back, r2.Root)
        Assert.True(back.HasOrderlistBindingsPending)
    End Sub

    <Fact>
    Public Sub PendingAndTradingRobotsCountAgainstTheTradingLimit()
        Dim root As New RobotGroupRoot
        Dim g As New RobotGroup
        root.Add(g)
        Dim trading As New Robot, pending As New Robot, online As New Robot
        g.Add(trading) : g.Add(pending) : g.Add(online)
        ' The Trading and Trade_Pending robots make 2, and with a limit of 2
        ' IsOverMaxRobotsAllowedTrading is already true, so reaching the limit counts. The Online
        ' robot is not counted.
        root.SettingsGlobal.MaxRobotsAllowedTradingAtOnce = 2
        trading.RobotStatus = RobotBase.EnumRobotStatus.Trading
        pending.RobotStatus = RobotBase.EnumRobotStatus.Trade_Pending
        online.RobotStatus = RobotBase.EnumRobotStatus.Online
        Assert.True(root.IsOverMaxRobotsAllowedTrading)
        ' Taking the pending robot offline leaves one counted robot, under the limit. The Offline
        ' count of 1 shows it is the only Offline robot.
        pending.TakeOffline()
        Assert.False(root.IsOverMaxRobotsAllowedTrading)
        Assert.Equal(1, root.GetRobotsCount(RobotBase.EnumRobotStatus.Offline))
    End Sub
End Class
