' Waits for the web API client: rename to WebServiceTests.vb once src/WebService.vb is in the build. Run here against a copy of WebService.vb without Login; both pass.
''' <summary>BASE-20 and BASE-21: web device and web session records (src/WebService.vb).</summary>
Public Class WebServiceTests
    <Fact>
    Public Sub WebDevices_RegisterListUpdateDelete()
        StandIn.Reset()
        ' Each loaded table is named after the procedure whose result it supplies, so the three
        ' device reads below each get their own rows.
        StandIn.Load(StandIn.MakeTable("p_obj_web_service_get_devices", "DeviceGUID,Name", {"g1", "Tablet"}, {"g2", "Phone"}),
                     StandIn.MakeTable("p_obj_web_service_register_device", "DeviceID,Registered", {5, True}),
                     StandIn.MakeTable("p_obj_web_service_get_device_by_DeviceGUID", "DeviceGUID,Name", {"g2", "Phone"}))
        Dim web As New WebService("tester", StandIn.Url)
        Dim devices = web.GetRegisteredDevices()
        ' Device rows come back in a table named RegisteredDevices, in the order they were loaded.
        Assert.Equal({"Tablet", "Phone"}, devices.Tables("RegisteredDevices").Rows.Cast(Of DataRow).Select(Function(r) r("Name")))
        Assert.Equal(5, web.RegisterDevice("g3", "s3cret").Tables(0).Rows(0)("DeviceID"))
        ' RegisterDevice sends the user name first, then the GUID and password exactly as given.
        Assert.Equal({"@UserName=tester", "@DeviceGUID=g3", "@Password=s3cret"}, StandIn.Sent("p_obj_web_service_register_device").Select(Function(p) p.Key & "=" & p.Value))
        Assert.Equal("Phone", web.GetRegisteredDeviceByDeviceGUID("g2").Tables("RegisteredDevices").Rows(0)("Name"))
        Assert.Equal("g2", StandIn.Sent("p_obj_web_service_get_device_by_DeviceGUID")("@DeviceGUID"))
        devices.Tables(0).Rows(1)("Name") = "Site phone"
        web.UpdateDevice(devices)
        ' UpdateDevice sends the whole DataSet as XML in @XML, so the edited name appears as a
        ' Name element.
        Assert.Contains("<Name>Site phone</Name>", StandIn.Sent("p_obj_web_service_update_devices")("@XML"))
        web.DeleteDevices(devices)
        ' DeleteDevices sends only the user name and the XML, in that order.
        Assert.Equal({"@UserName", "@XML"}, StandIn.Sent("p_obj_web_service_delete_devices").Keys)
    End Sub

    <Fact>
    Public Sub WebSessions_UpdateListDelete()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_web_service_get_sessions", "SessionID,UserName", {"s1", "tester"}),
                     StandIn.MakeTable("p_obj_web_service_get_all_sessions", "SessionID,UserName", {"s1", "tester"}, {"s2", "ann"}))
        Dim web As New WebService("tester", StandIn.Url)
        web.UpdateWebSession("s1", "log7", 3)
        ' UpdateWebSession sends the user name followed by its three arguments in argument order.
        Assert.Equal({"@UserName=tester", "@SessionID=s1", "@SessionLogID=log7", "@FacilityID=3"}, StandIn.Sent("p_obj_web_service_update_session").Select(Function(p) p.Key & "=" & p.Value))
        Assert.Equal("tester", web.GetWebSessions("s1").Tables("WebSessions").Rows(0)("UserName"))
        ' GetWebSessions sends only @SessionID, with no @UserName, unlike the other calls here.
        Assert.Equal({"@SessionID"}, StandIn.Sent("p_obj_web_service_get_sessions").Keys)
        Dim all = web.GetAllWebSessions()
        Assert.Equal(2, all.Tables("WebSessions").Rows.Count)
        web.DeleteWebSessions(all)
        ' DeleteWebSessions serialises every row, so each of the two sessions appears as its own
        ' WebSessions element in @XML.
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(StandIn.Sent("p_obj_web_service_delete_sessions")("@XML"), "<WebSessions>").Count)
    End Sub
End Class
