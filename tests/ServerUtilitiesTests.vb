' Files, images, users and rights, configuration, and the other utility methods.
<Collection("site")>
Public Class ServerUtilitiesTests
    ''' <summary>
    ''' Tests 142 and 149 look for files the service writes to drive-rooted paths under a "C:"
    ''' folder inside this directory, and the file tests create their folders here.
    ''' </summary>
    Private Shared ReadOnly HostDirectory As String = Path.Combine(Site.Root, ".run", "host")

    <Fact>
    Public Sub HelloWorld_answers_hello_world()
        ' This is the only call made to Service1; every other test calls WovenService or
        ' ExportServ.
        Assert.Equal("Hello World", Site.Call("Service1", "HelloWorld").Value)
    End Sub

    <Fact>
    Public Sub GetString_returns_its_text_in_upper_case()
        ' The expected answer is the same text in upper case, so "abc" must come back as "ABC".
        Assert.Equal("ABC", Site.Call("WovenService", "GetString", Site.Arg("StrText", "abc")).Value)
    End Sub

    ''' <summary>
    ''' The arguments come last so that a ParamArray can take them, but they are returned second.
    ''' This matches the parameter order of the theories that use these rows: method, args, proc,
    ''' param, value.
    ''' </summary>
    Private Shared Function Job(method As String, proc As String, param As String, value As String, ParamArray args As (String, String)()) As Object()
        Return {method, args, proc, param, value}
    End Function

    Public Shared Iterator Function Retrievals() As IEnumerable(Of Object())
        ' method, procedure, its parameter, the value sent, arguments
        Yield Job("CostingPhotoRetrive", "SH_ImageRet", "@CostNo", "41", Site.Arg("lngCostno", 41))
        Yield Job("KCostPhotoRetrieve", "KCostPhotoRetrieve", "@CostNo", "42", Site.Arg("lngCostNo", 42))
        ' Four arguments are sent, but only the transaction type "CP" is checked, against the
        ' @TranType parameter of KCriticalPhotoRetrieve.
        Yield Job("KCritPathPhotoRetrieve", "KCriticalPhotoRetrieve", "@TranType", "CP", Site.Arg("lngOrderId", 43), Site.Arg("lngIpono", 44), Site.Arg("StrTranType", "CP"), Site.Arg("IntType", 1))
        Yield Job("ImagePrint", "SH_LoadPicture", "@IpoNo", "45", Site.Arg("lngCostno", 45))
        Yield Job("ImageRetrive", "Sh_ImageReturn", "@ImageId", "46", Site.Arg("ImageId", 46))
        Yield Job("PhotoRetrive", "BCostingImage", "@OrderId", "47", Site.Arg("lngCostno", 47))
        ' No arguments are sent, yet @ImageId must still be recorded as "0".
        Yield Job("RetriveAllImage", "RetriveImage", "@ImageId", "0")
        Yield Job("RetriveAllSampleImage", "RetriveSampleImage", "@SampleNo", "48", Site.Arg("ImageId", 48))
        Yield Job("KSamplePhotoRetrieve", "KSamplePhotoRetrieve", "@SampNo", "49", Site.Arg("lngSampleNo", 49))
        Yield Job("SamplingPhotoRetrive", "SH_PictureRet", "@SampNo", "50", Site.Arg("lngCostno", 50))
        ' Here the checked value is text rather than a number: "BMS" must reach @Product.
        Yield Job("sGetUserRights", "sGetUserRights", "@Product", "BMS", Site.Arg("UserID", 51), Site.Arg("Product", "BMS"))
        Yield Job("SwatchImageRetrive", "USP_SwatchImage_Retrieve", "@FabRecDtlid", "52", Site.Arg("recdtlId", 52), Site.Arg("Sno", 1))
        Yield Job("UserRet", "bUserDet", "@Userid", "53", Site.Arg("lngUserid", 53))
    End Function

    <Theory, MemberData(NameOf(Retrievals))>
    Public Sub Retrievals_send_their_input_and_return_the_procedures_rows(method As String, args As (String, String)(), proc As String, param As String, value As String)
        Dim result = Site.Call("WovenService", method, args)
        ' The value is compared as text with the parameter recorded for the procedure's last call.
        ' For example, CostingPhotoRetrive sends lngCostno 41, so SH_ImageRet must have been given
        ' @CostNo "41".
        Assert.Equal(value, Site.LastCall(proc)(param))
        ' The returned rows must also carry that value in a column named after the parameter
        ' without its "@". For example, the column is CostNo, and one of its values must be "41".
        Assert.Contains(value, Site.Values(result, param.TrimStart("@"c)))
    End Sub

    Public Shared Iterator Function Saves() As IEnumerable(Of Object())
        ' The bytes 1, 2, 3 are sent as Base64, and the binary parameters below are expected to be
        ' recorded in hex, as "010203".
        Dim image = Convert.ToBase64String({1, 2, 3})
        ' method, procedure, its parameter, the value it must carry, arguments
        Yield Job("FabricImageSave", "FabricRecImageSave", "@SwatImage", "010203", ("swatimage", image), Site.Arg("Sno", 2), Site.Arg("FabRecid", 54))
        ' The password is sent with spaces on both sides but must reach @Password as "pw55", so it
        ' is trimmed. The next row sends it without spaces.
        Yield Job("FactoryPasswordUpdate", "FactoryPasswordUpdate", "@Password", "pw55", Site.Arg("lngFactoryId", 55), Site.Arg("StrPassword", " pw55 "))
        Yield Job("UserPasswordUpdate", "aUserPasswordUpdate", "@Password", "pw56", Site.Arg("lngUserId", 56), Site.Arg("StrPassword", "pw56"))
        ' The comments document goes along with the image, but only the image bytes reaching
        ' @Image are checked.
        Yield Job("ImageSave", "Sh_SaveImage", "@Image", "010203", Site.Doc("CommentsDoc", Site.Row("Comment", "Text", "front")), Site.Arg("ImageId", 57), ("Image", image))
        Yield Job("SampleImageSave", "SampleSaveImage", "@SampleNo", "58", Site.Arg("ImageId", 58), ("Image", image))
        Yield Job("WSavePicture", "KSamplePicSave", "@PictureInfo", "front view", Site.Arg("OrderId", 59), Site.Arg("PicInfo", "front view"), Site.Arg("TranType", "S"), Site.Arg("Slno", "1"), Site.Arg("ImageId", 3))
        ' @OName must take the OrderName field of the posted row, not the method's name.
        Yield Job("TestSave", "usp_Testsave", "@OName", "Shirts", Site.Doc("XmlDoc", Site.Row("TblTest", "OrderNO", 60, "OrderName", "Shirts", "OrderDate", "2026-12-01", "Style", "S1", "Art", "A1")))
        ' The row has Userid 0 and Optype "New"; only UserName "Asha" is checked at @UserName.
        Yield Job("rUserSave", "rUser", "@UserName", "Asha", Site.Doc("xmlDoc", Site.Row("tblUsermst", "Userid", 0, "UserCode", "U61", "UserName", "Asha", "Password", "p", "Dept", "Merch", "Desg", "Lead",
            "Mailid", "a@x", "SamporPat", "S", "Buylog", 1, "AdvOpts", 0, "Supr1UserId", 2, "Supr2UserId", 3, "Active", "Y", "Mailpassword", "m", "DeptId", 4, "DesgId", 5,
            "LCRequstActive", "N", "LCRequstMailId", 6, "Optype", "New")))
        Yield Job("BSamplePictureSave", "USP_ORDER_IMAGE_MARK_SAVE", "@IMAGE_NAME", "mark.png", Site.Doc("xmlDoc", Site.Row("USP_ORDER_IMAGE_MARK_SAVE", "BUYERID", 62, "SEASONID", 1, "IPONO", 0, "SAMPLENO", 7, "IMAGE_NAME", "mark.png",
            "SAMPLE_TYPE_ID", 2, "MARKING_IMAGE_ID", 3, "LAST_UPDATED_BY", 4, "COMMENTS", "c")))
    End Function

    <Theory, MemberData(NameOf(Saves))>
    Public Sub Saves_send_their_input_to_their_procedure(method As String, args As (String, String)(), proc As String, param As String, value As String)
        Dim result = Site.Call("WovenService", method, args)
        Assert.Equal(value, Site.LastCall(proc)(param))
        ' "rror" matches both "Error" and "error" without caring about the case of the first
        ' letter.
        Assert.DoesNotContain("rror", result.Value)
    End Sub

    <Fact>
    Public Sub Procedures_without_parameters_are_called()
        For Each pair In {("LoginRet", "GetLogin"), ("sysRet", "kSysRet")}
            ' The count is taken before each call, so calls made by other tests do not matter.
            ' Exactly one new call of the procedure must follow.
            Dim before = Site.CallsOf(pair.Item2).Count
            Site.Call("WovenService", pair.Item1)
            Assert.Equal(before + 1, Site.CallsOf(pair.Item2).Count)
        Next
    End Sub

    <Fact>
    Public Sub ImageIdSave_returns_the_number_the_procedure_gives_a_new_image()
        ' Image id 0 asks for a new image. The reply must parse with CInt to a number above zero.
        Dim number = Site.Call("WovenService", "ImageIdSave", Site.Arg("ImageId", 0), ("Image", Convert.ToBase64String({7}))).Value
        Assert.True(CInt(number) > 0)
        ' The single byte 7 is expected at PImageSave's @Image as the hex "07".
        Assert.Equal("07", Site.LastCall("PImageSave")("@Image"))
    End Sub

    <Fact>
    Public Sub sSaveUserRights_replaces_the_users_rights_row_by_row()
        ' Each row gives user 63 rights on one menu, with the menu name also used as its
        ' DisplayName.
        Dim right = Function(menu As String) Site.Row("tblUserRights", "UserId", 63, "MenuName", menu, "Enable", "Y", "Visible", "Y", "New", "Y", "Edit", "N", "Del", "N",
                                                     "Search", "Y", "Cancel", "N", "SlNo", 1, "Print", "Y", "Save", "Y", "Product", "BMS", "DisplayName", menu, "ModifyId", 1)
        Site.Call("WovenService", "sSaveUserRights", Site.Doc("xmlDOC", right("Orders"), right("Costing")))
        ' Deleting user 63's rights is checked before the saves, which is what makes this a
        ' replace rather than an add.
        Assert.Equal("63", Site.LastCall("sDeleteUserRights")("@UserId"))
        ' Filtering on user 63 leaves out saves made for other users. The menus must arrive as
        ' exactly Orders then Costing, in document order.
        Assert.Equal({"Orders", "Costing"}, Site.CallsOf("sSaveUserRights").Where(Function(c) c("@UserId") = "63").Select(Function(c) c("@MenuName")))
    End Sub

    <Fact>
    Public Sub FindMACAddress_answers_the_MAC_address_of_an_adapter_of_this_machine()
        ' the adapters that are up, not the loopback, hold an address and are not a WAN link; none: the answer is empty
        Dim macs = NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().Where(
            Function(n) n.OperationalStatus = NetworkInformation.OperationalStatus.Up AndAlso n.NetworkInterfaceType <> NetworkInformation.NetworkInterfaceType.Loopback AndAlso
                        n.GetIPProperties().UnicastAddresses.Count > 0 AndAlso Not n.Description.ToUpper().Contains("WAN")).Select(Function(n) n.GetPhysicalAddress().ToString()).ToList()
        ' PhysicalAddress.ToString gives hex digits without separators, so the answer is compared
        ' in that form.
        Dim answer = Site.Call("WovenService", "FindMACAddress").Value
        ' With no matching adapter the answer must be empty. Otherwise it must equal the address
        ' of one of the matching adapters.
        If macs.Count = 0 Then Assert.Equal("", answer) Else Assert.Contains(answer, macs)
    End Sub

    <Fact>
    Public Sub Testing_saves_both_seasons()
        Site.Call("WovenService", "Testing", Site.Arg("strSeason1", "Spring 27"), Site.Arg("strSeason2", "Autumn 27"))
        ' Every save ever recorded for rSeasonSave is collected, in call order.
        Dim seasons = Site.CallsOf("rSeasonSave").Select(Function(c) c("@Season")).ToList()
        ' Only the last two calls are compared, so earlier season saves do not interfere. The
        ' first season must be saved before the second.
        Assert.Equal({"Spring 27", "Autumn 27"}, seasons.Skip(seasons.Count - 2))
    End Sub

    <Fact>
    Public Sub Images_are_read_from_the_image_tables()
        ' The @p0 parameter carries the raw bytes 4, 5 into the image table.
        Site.Query("INSERT INTO tblImageMst (ImageId, ImageData) VALUES (64, @p0)", New Byte() {4, 5})
        ' This row links order I64 to image 64, so that GetImage can find the image by its Ipono.
        Site.Query("INSERT INTO tblOrderImageDtl (Ipono, ImageId) VALUES ('I64', 64)")
        Site.Query("INSERT INTO tblSampleHdr (SampNo, SamplePict) VALUES (65, @p0)", New Byte() {6})
        ' Binary columns come back as Base64 text. Bytes 4, 5 are expected once in ImageData, from
        ' both the order lookup and the id lookup.
        Assert.Equal({Convert.ToBase64String({4, 5})}, Site.Values(Site.Call("WovenService", "GetImage", Site.Arg("Ipono", "I64")), "ImageData"))
        Assert.Equal({Convert.ToBase64String({4, 5})}, Site.Values(Site.Call("WovenService", "VImageRetrive", Site.Arg("ImageId", 64)), "ImageData"))
        Assert.Equal({Convert.ToBase64String({6})}, Site.Values(Site.Call("WovenService", "BSampleImage", Site.Arg("SampNo", 65)), "SamplePict"))
    End Sub

    <Fact>
    Public Sub FileWrite_then_FileRead_gives_back_the_lines_or_the_error()
        ' The Notes folder is created first, so this test does not cover writing into a missing
        ' folder.
        Directory.CreateDirectory(Path.Combine(HostDirectory, "Notes"))
        ' The CRLF in LineBytes splits the text into two lines of the file.
        Assert.Equal("Record Written Successfully", Site.Call("WovenService", "FileWrite", Site.Arg("LineBytes", "first" & vbCrLf & "second"), Site.Arg("Foldername", "Notes"), Site.Arg("FileName", "a.txt")).Value)
        Dim lines = Site.Values(Site.Call("WovenService", "FileRead", Site.Arg("Foldername", "Notes"), Site.Arg("FileName", "a.txt")), "string")
        ' Only the first two entries are checked, so any further entries returned by FileRead are
        ' allowed.
        Assert.Equal({"first", "second"}, lines.Take(2))
        ' For a missing file the reply is a single string, and that string must name the file.
        Assert.Contains("missing.txt", Site.Values(Site.Call("WovenService", "FileRead", Site.Arg("Foldername", "Notes"), Site.Arg("FileName", "missing.txt")), "string").Single())
    End Sub

    <Fact>
    Public Sub WriteFile_then_ReadFile_gives_back_the_bytes()
        Site.Call("WovenService", "WriteFile", ("Arr", Convert.ToBase64String({10, 20, 30})), Site.Arg("FileName", "upload.bin"))
        ' ReadFile must return the same Base64 text that was written: bytes 10, 20, 30 in, the
        ' same bytes out.
        Assert.Equal(Convert.ToBase64String({10, 20, 30}), Site.Call("WovenService", "ReadFile", Site.Arg("FileName", "upload.bin")).Value)
        ' An empty file name must give a non-empty reply rather than the empty one a plain success
        ' would give.
        Assert.NotEqual("", Site.Call("WovenService", "WriteFile", ("Arr", Convert.ToBase64String({1})), Site.Arg("FileName", "")).Value)
    End Sub

    <Theory>
    <InlineData("WovenService")>
    <InlineData("ExportServ")>
    Public Sub CreateXMLFile_saves_the_posted_document(service As String)
        ' Both services write to the same COMFile.xml. Putting the service's name in InvNo shows
        ' that this run wrote the file, not an earlier one.
        Site.Call(service, "CreateXMLFile", Site.Doc("xmlDoc", Site.Row("tblInvoice", "InvNo", service)))
        Dim saved = XDocument.Load(Path.Combine(HostDirectory, "C:", "Target Transaction Files", "COMFile.xml"))
        Assert.Equal(service, saved.Descendants("InvNo").Single().Value)
    End Sub

    <Fact>
    Public Sub SaveRestore_saves_the_document_under_its_name_and_refuses_a_path()
        Site.Call("WovenService", "SaveRestore", Site.Doc("XmlDoc", Site.Row("tblRestore", "Id", 66)), Site.Arg("StrFileName", "restore66"))
        ' The name "restore66" is saved with ".xml" added, under the "C:" folder of the host
        ' directory.
        Assert.Equal("66", XDocument.Load(Path.Combine(HostDirectory, "C:", "restore66.xml")).Descendants("Id").Single().Value)
        ' A name holding a relative path such as "../up" must be refused with an
        ' InvalidOperationException.
        Dim refused = Assert.Throws(Of InvalidOperationException)(Sub() Site.Call("WovenService", "SaveRestore", Site.Doc("XmlDoc", Site.Row("t", "Id", 1)), Site.Arg("StrFileName", "../up")))
        Assert.Contains("Invalid file name", refused.Message)
    End Sub

    <Fact>
    Public Sub GetUpdatedExeDate_returns_the_date_of_the_deployed_program()
        Dim folder = Path.Combine(Site.Root, "src", "TargetUpdate")
        Directory.CreateDirectory(folder)
        Dim exe = Path.Combine(folder, "BMS-3.0.exe")
        File.WriteAllText(exe, "program")
        ' The expected answer is built from this write time and compared by its ISO 8601 prefix,
        ' so any fractional seconds or offset that follow are ignored.
        File.SetLastWriteTime(exe, New DateTime(2026, 11, 2, 10, 30, 0))
        Try
            Assert.StartsWith("2026-11-02T10:30:00", Site.Call("WovenService", "GetUpdatedExeDate").Value)
        Finally
            ' The folder is deleted even when the assertion fails, so the fake program does not
            ' stay behind for other tests.
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub Configuration_methods_read_the_sites_settings()
        Assert.Equal(Site.Setting("ConnectionString"), Site.Call("WovenService", "ReturnConString").Value)
        ' The connection string is followed by a line feed and the name of the service that
        ' answered.
        Assert.Equal(Site.Setting("ConnectionString") & vbLf & " From : WovenService", Site.Call("WovenService", "GetConfiguration").Value)
        ' The connection string is split on ";" and every "Password=" part is dropped. The parts
        ' that remain must come back in the same order.
        Assert.Equal(Site.Setting("ConnectionString").Split(";"c).Where(Function(p) Not p.StartsWith("Password=")), Site.Values(Site.Call("WovenService", "Connection_Informations"), "string"))
        Assert.Equal(Site.Setting("StaticIP_Mail"), Site.Call("WovenService", "GetURL").Value)
        Assert.Equal(Site.Setting("StaticIP_MailOutside"), Site.Call("WovenService", "GetURLOutSide").Value)
    End Sub

    <Fact>
    Public Sub SetConfiguration_rewrites_the_connection_string_in_the_sites_config()
        Dim config = Path.Combine(Site.Root, "src", "Web.config")
        ' The config is saved byte for byte before the change so that the finally block can put it
        ' back exactly.
        Dim original = File.ReadAllBytes(config)
        Try
            ' An empty reply means the rewrite succeeded.
            Assert.Equal("", Site.Call("WovenService", "SetConfiguration", Site.Arg("ConnectionString", "Data Source=127.0.0.1,1;Initial Catalog=Other")).Value)
            ' Reading the setting back shows the new string reached the config the site reads.
            Assert.Equal("Data Source=127.0.0.1,1;Initial Catalog=Other", Site.Setting("ConnectionString"))
        Finally
            File.WriteAllBytes(config, original)
            ' The site is restarted after the original config is restored, so later tests run with
            ' the original connection string.
            Site.Restart()
        End Try
    End Sub
End Class
