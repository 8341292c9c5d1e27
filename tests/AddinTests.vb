Imports Microsoft.Win32
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports Xunit

Public Class AddinTests
    Private Const ToolTitle As String = "ＣＡＤ便利ツール"
    ''' <summary>
    ''' Names the same per-user key that LicCheck reads and writes, so that tests can clear it or
    ''' read its "02" and "99" values.
    ''' </summary>
    Private Const LicenceKey As String = "Software\CKIT\" & PROGRAM_ID

    ''' <summary>
    ''' Builds a host of the given revision with a part document active, as Program.Main sets it up.
    ''' </summary>
    Private Shared Function NewApp(revision As String) As SldWorks
        Return New SldWorks With {.RevisionNumber = revision, .ActiveDoc = New ModelDoc2(swDocumentTypes_e.swDocPART)}
    End Function

    <Fact>
    Public Sub Register_WritesTheKeys_AndUnregisterRemovesThem()
        ' The registry keys are named by the braced GUID of the add-in class, as the paths opened
        ' below show.
        Dim guid = "{" & GetType(SwAddin).GUID.ToString() & "}"

        SwAddin.RegisterFunction(GetType(SwAddin))

        Using addinKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\SolidWorks\Addins\" & guid)
            ' The expected default values are 0 under the machine-wide add-in key and 1 under the
            ' per-user startup key.
            Assert.Equal(0, addinKey.GetValue(Nothing))
            Assert.Equal("SolraVex description", addinKey.GetValue("Description"))
            Assert.Equal("SolraVex", addinKey.GetValue("Title"))
        End Using
        Using startupKey = Registry.CurrentUser.OpenSubKey("Software\SolidWorks\AddInsStartup\" & guid)
            Assert.Equal(1, startupKey.GetValue(Nothing))
        End Using

        SwAddin.UnregisterFunction(GetType(SwAddin))

        Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\SolidWorks\Addins\" & guid))
        Assert.Null(Registry.CurrentUser.OpenSubKey("Software\SolidWorks\AddInsStartup\" & guid))
        ' A missing key is only reported.
        Assert.Single(TitlesShownBy(Sub() SwAddin.UnregisterFunction(GetType(SwAddin))))
    End Sub

    <Fact>
    Public Sub Load_IsRefusedByTheLicence()
        ' Deleting the key first (False means no error if it is absent) makes LicCheck take its
        ' first-run branch, so the 30-second repeat of a recorded failure cannot apply.
        Registry.CurrentUser.DeleteSubKeyTree(LicenceKey, False)
        Dim app = NewApp("31.0.0")
        Dim loaded As Boolean = True

        Dim titles = TitlesShownBy(Sub() loaded = New SwAddin().ConnectToSW(app, 1))

        Assert.False(loaded)
        Assert.Empty(titles)
        Assert.Empty(app.MenuItems)
        ' "02" holds the failure marker that LicCheck writes when a library call fails or throws.
        Assert.Equal("Colection Kit", Registry.CurrentUser.OpenSubKey(LicenceKey).GetValue("02"))
    End Sub

    <Fact>
    Public Sub Load_RefusesAnUnsupportedRevision_SilentlyWithin30SecondsOfTheMessage()
        Registry.CurrentUser.DeleteSubKeyTree(LicenceKey, False)
        Dim app = NewApp("33.0.0")

        Assert.Equal({ToolTitle}, TitlesShownBy(Sub() Assert.False(New SwAddin().ConnectToSW(app, 1))))
        Assert.NotNull(Registry.CurrentUser.OpenSubKey(LicenceKey).GetValue("99"))

        ' Backdates the message time by 5 seconds, inside the 30-second window, so the next
        ' refusal shows nothing even for another unsupported revision.
        Registry.CurrentUser.OpenSubKey(LicenceKey, True).SetValue("99", Format(Now.AddSeconds(-5), "yyyy'/'MM'/'dd HH':'mm':'ss"))
        Assert.Empty(TitlesShownBy(Sub() Assert.False(New SwAddin().ConnectToSW(NewApp("99.0.0"), 1))))
        ' app was only used for the first attempt, and its refused load added no menu items.
        Assert.Empty(app.MenuItems)
    End Sub

    <Fact>
    Public Sub Unload_RemovesTheMenuItemsItOwns()
        Dim app = NewApp("31.0.0")
        ' Adds the bisector item for each of the three document types and a licence item on type
        ' 0, so there is something for DisconnectFromSW to remove.
        For Each docType In {swDocumentTypes_e.swDocPART, swDocumentTypes_e.swDocASSEMBLY, swDocumentTypes_e.swDocDRAWING}
            app.AddMenuItem4(docType, 1, "二等分線作成@ﾕｰﾃｨﾘﾃｨ", 0, "SWBisector", "", "二等分線作成", "")
        Next
        app.AddMenuItem3(0, 1, "ライセンス返却@ｺﾚｸｼｮﾝｷｯﾄ", -1, "PririmexLHenkyaku", "", "コレクションキットツール", "")
        Dim addin As New SwAddin()

        ' The licence refuses the load, but the add-in has taken the host by then.
        addin.ConnectToSW(app, 1)
        ' g_AddinMenuSW decides what unloading removes: at 0 only the bisector items go, at 1 the
        ' licence item goes too.
        g_AddinMenuSW = 0
        Assert.True(addin.DisconnectFromSW())
        Assert.Equal({"ライセンス返却@ｺﾚｸｼｮﾝｷｯﾄ"}, app.MenuItems.Select(Function(m) m.MenuItem))

        addin.ConnectToSW(app, 1)
        g_AddinMenuSW = 1
        Assert.True(addin.DisconnectFromSW())
        Assert.Empty(app.MenuItems)
        ' Reset because the module field is shared by every test; test parallelization is turned
        ' off in MessageBoxes.
        g_AddinMenuSW = 0
    End Sub

    <Fact>
    Public Sub MenuCallbacks_ShowTheirRefusalWithoutALicence()
        Dim app = NewApp("31.0.0")
        Dim part As ModelDoc2 = app.ActiveDoc
        ' Two perpendicular lines give the bisector callback a usable selection, so the refusal
        ' comes from the licence and the line count stays at 2.
        part.CreateLine2(0, 0, 0, 0.1, 0, 0).Select4(True, Nothing)
        part.CreateLine2(0, 0, 0, 0, 0.1, 0).Select4(True, Nothing)
        Dim addin As New SwAddin()
        addin.ConnectToSW(app, 1)

        For Each callback In {"SWBisector", "PririmexLkcheck", "PririmexLHenkyaku"}
            ' CallByName invokes the method by name on the object the add-in gave
            ' SetAddinCallbackInfo, as a menu click does.
            Assert.Equal({ToolTitle}, TitlesShownBy(Sub() CallByName(app.AddinCallbacks, callback, CallType.Method)))
        Next
        Assert.Equal(2, part.SketchLines.Count)
    End Sub
End Class
