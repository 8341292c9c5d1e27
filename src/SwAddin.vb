' Hosts the tool as a SolidWorks add-in. The COM registration functions write and delete the
' registry keys SolidWorks reads to list the add-in and load it at startup. On load, ConnectToSW
' refuses unsupported revisions and failed licences, then adds the bisector menu items. Unless
' another add-in already provides them, it also adds the licence-return and remaining-period
' items, recording that choice in g_AddinMenuSW. DisconnectFromSW reads the same flag to decide
' which items to remove and then releases the application object. Menu clicks reach the public
' Subs by name through the callback object set in ConnectToSW.
#Region "My using directives"
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished
Imports SolidWorksTools
Imports SolidWorksTools.File
Imports System.Runtime.InteropServices

Imports Microsoft.Win32
#End Region

''' <summary>
''' The Guid appears in both registry key names, and the attribute supplies the description, title
''' and startup flag that RegisterFunction writes.
''' </summary>
<Guid("DDE6371E-6B8D-41A2-93F6-3C4ECAA0781F"), ComVisible(True)> _
<SwAddinAttribute(Description:="SolraVex description", Title:="SolraVex", LoadAtStartup:=True)> _
Public Class SwAddin
    Implements SolidWorks.Interop.swpublished.SwAddin
#Region "Local Variables"
    ''' <summary>
    ''' Set in ConnectToSW and released in DisconnectFromSW, so SwApp is Nothing outside that
    ''' window.
    ''' </summary>
    Dim WithEvents iSwApp As SldWorks
    ''' <summary>
    ''' Cookie from SolidWorks, passed to every menu call so the items are tied to this add-in.
    ''' </summary>
    Dim addinID As Integer

#End Region

#Region "Properties"
    Public ReadOnly Property SwApp() As SldWorks
        Get
            Return iSwApp
        End Get
    End Property

#End Region

#Region "Arrays"
#End Region

#Region "SolidWorks Registration"
    ''' <summary>
    ''' Reads the attribute from SwAddin itself rather than from t. If the attribute is missing,
    ''' SWattr stays Nothing and its first use throws NullReferenceException, showing the dedicated
    ''' message after the machine-wide key has already been created.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub RegisterFunction(ByVal t As Type)
#Region "Get Custom Attribute: SwAddinAttribute"
        Dim SWattr As SwAddinAttribute = Nothing
        Dim tARR() As Object

        tARR = System.Attribute.GetCustomAttributes(GetType(SwAddin), GetType(SwAddinAttribute))

        If tARR.Length > 0 Then
            SWattr = CType(tARR(0), SwAddinAttribute)
        End If
#End Region

        Dim rk As RegistryKey = Nothing
        Dim rk2 As RegistryKey = Nothing
        Try
            rk = Registry.LocalMachine
            rk2 = Registry.CurrentUser
            Dim keyname As String = "SOFTWARE\SolidWorks\Addins\{" & t.GUID.ToString() & "}"
            Dim addinkey As RegistryKey = rk.CreateSubKey(keyname)
            addinkey.SetValue(Nothing, 0)

            addinkey.SetValue("Description", SWattr.Description)
            addinkey.SetValue("Title", SWattr.Title)
            addinkey.Close()

            keyname = "Software\SolidWorks\AddInsStartup\{" & t.GUID.ToString() & "}"

            addinkey = rk2.CreateSubKey(keyname)
            addinkey.SetValue(Nothing, SWattr.LoadAtStartup, RegistryValueKind.DWord)
            addinkey.Close()

        Catch ex As NullReferenceException
            Console.WriteLine("There was a problem registering this dll: SWattr is null.\n " & ex.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem registering this dll: SWattr is null.\n" & ex.Message)

        Catch ex As Exception
            Console.WriteLine("There was a problem registering this dll: " & ex.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem registering this dll: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' DeleteSubKey throws when a key is absent, which lands in the general handler; if the
    ''' machine-wide key is missing, the per-user key is left in place.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub UnregisterFunction(ByVal t As Type)
        Dim rk As RegistryKey = Nothing
        Dim rk2 As RegistryKey = Nothing
        Try
            rk = Registry.LocalMachine

            rk2 = Registry.CurrentUser
            Dim keyname As String = "SOFTWARE\SolidWorks\Addins\{" & t.GUID.ToString() & "}"
            rk.DeleteSubKey(keyname)

            keyname = "Software\SolidWorks\AddInsStartup\{" & t.GUID.ToString() & "}"
            rk2.DeleteSubKey(keyname)

        Catch ex As NullReferenceException
            Console.WriteLine("There was a problem unregistering this dll: SWattr is null.\n " & ex.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem unregistering this dll: SWattr is null.\n" & ex.Message)

        Catch ex As Exception
            Console.WriteLine("There was a problem unregistering this dll: " & ex.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem unregistering this dll: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "SolidWorks Add-in Callbacks"
    ''' <summary>
    ''' The revision check runs first, then LicCheck in boot mode, and menus are added only after
    ''' both pass, so a False return leaves no items behind.
    ''' </summary>
    Public Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.ConnectToSW
        iSwApp = CType(ThisSW, SldWorks)
        addinID = Cookie

        Dim lastCheckdate As Date
        Dim matureDate As String
        Dim lastCheckTimeElapsed As TimeSpan

        '■イベント用コールバック情報をセット
        iSwApp.SetAddinCallbackInfo(0, Me, addinID)

        Dim sRevnum As String

        sRevnum = iSwApp.RevisionNumber
        Dim Revision As Double
        ' Takes the first two characters as the major revision. For example, "31.2.0" gives 31,
        ' which passes, while "33.0.0" gives 33, which is refused with the version-specific
        ' message.
        Revision = Val(Left(sRevnum, 2))


        If Revision < 30 Or Revision > 32 Then
            Dim verRegkey As RegistryKey
            verRegkey = Registry.CurrentUser.OpenSubKey("Software\CKIT\" & PROGRAM_ID, True)
            If verRegkey Is Nothing = False Then
                matureDate = CType(verRegkey.GetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss")), String)
                lastCheckdate = CType(matureDate, Date)
                lastCheckTimeElapsed = CType(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"), Date) - lastCheckdate
                ' Value "99" records the last refusal message, and a new refusal 0.5 to 30 seconds
                ' after it returns quietly without another message. When "99" is missing, the
                ' default is the current time, giving about 0 seconds, which is below the window,
                ' so the message is shown.
                If lastCheckTimeElapsed.TotalSeconds >= 0.5 And lastCheckTimeElapsed.TotalSeconds <= 30 Then
                    verRegkey.Close()
                    Return False
                End If
            End If

            Dim Msgtxt As String
            Msgtxt = "現在、使用中のツールはSolidWorks2024対応版です。" & vbCr & vbCr
            If Revision = 33 Then
                Msgtxt = Msgtxt & "SolidWorks2025は、未対応バージョンのため、組込を中止します。"
            Else
                Msgtxt = Msgtxt & "未対応バージョンのため、組込を中止します。"
            End If

            MsgBox(Msgtxt, vbExclamation, "ＣＡＤ便利ツール")
            ' The stamp is written after the message box closes, so the 30-second window counts
            ' from when the user dismissed it.
            If verRegkey Is Nothing = False Then
                verRegkey.SetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                verRegkey.Close()
            Else
                Dim btimeRegkey2 As RegistryKey
                btimeRegkey2 = Registry.CurrentUser.CreateSubKey("Software\CKIT\" & PROGRAM_ID)
                btimeRegkey2.SetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                btimeRegkey2.Close()
            End If

            Return False
        End If

        ' Boot mode lets LicCheck refuse at once after a failure recorded in the last 30 seconds.
        If LicCheck(True) = False Then
            Return False
        End If

        ' Item text is "item@menu". "SWBisector" is resolved by name on this instance, registered
        ' earlier through SetAddinCallbackInfo. The same item is added for parts, assemblies and
        ' drawings, and DisconnectFromSW removes all three using the same text.
        iSwApp.AddMenuItem4(swDocumentTypes_e.swDocPART, addinID, "二等分線作成@ﾕｰﾃｨﾘﾃｨ", 0, "SWBisector", "", "二等分線作成", "")
        iSwApp.AddMenuItem4(swDocumentTypes_e.swDocASSEMBLY, addinID, "二等分線作成@ﾕｰﾃｨﾘﾃｨ", 0, "SWBisector", "", "二等分線作成", "")
        iSwApp.AddMenuItem4(swDocumentTypes_e.swDocDRAWING, addinID, "二等分線作成@ﾕｰﾃｨﾘﾃｨ", 0, "SWBisector", "", "二等分線作成", "")

        DlgTitle = "二等分線作成"

        ''SW上にアプリケーションが起動と共に表示される。
        Dim toolEntry As String

        Dim btimeRegkey As RegistryKey
        ' LicCheck creates this key when it is missing, so it exists here after a True result.
        btimeRegkey = Registry.CurrentUser.OpenSubKey("Software\CKIT\" & PROGRAM_ID, True)

        toolEntry = CType(btimeRegkey.GetValue("28", ""), String)

        ' Value "28" holds the tool name and this DLL's path joined by a comma; it is rewritten
        ' only when it differs, for example after the DLL has moved.
        If toolEntry <> "二等分線作成," & My.Application.Info.DirectoryPath & "\SolraVex.dll" Then
            btimeRegkey.SetValue("28", "二等分線作成," & My.Application.Info.DirectoryPath & "\SolraVex.dll")
        End If

        g_AddinMenuSW = 1

        Dim kitFolder As String
        Dim i As Integer
        Dim kitMenus
        Dim MyMenuCount As Integer

        ' If the shared submenu already has the licence-return item, the flag is cleared and this
        ' add-in adds neither licence item, nor removes them later.
        MyMenuCount = iSwApp.Frame.GetSubMenuCount(swDocumentTypes_e.swDocNONE, "ｺﾚｸｼｮﾝｷｯﾄ")

        If MyMenuCount > 0 Then
            kitMenus = iSwApp.Frame.GetSubMenus(swDocumentTypes_e.swDocNONE, "ｺﾚｸｼｮﾝｷｯﾄ")
            For i = 0 To MyMenuCount - 1
                If kitMenus(i) = "ライセンス返却" Then
                    g_AddinMenuSW = 0
                    Exit For
                End If
            Next
        End If

        If g_AddinMenuSW = 1 Then
            ' Value "06" holds a folder; an empty value, or a folder without the other DLL, means
            ' this add-in adds the two items itself.
            kitFolder = CType(btimeRegkey.GetValue("06", ""), String)
            If kitFolder = "" Then
                iSwApp.AddMenuItem3(0, addinID, "ライセンス返却@ｺﾚｸｼｮﾝｷｯﾄ", -1, "PririmexLHenkyaku", "", "コレクションキットツール", "")
                iSwApp.AddMenuItem3(0, addinID, "残期間表示@ｺﾚｸｼｮﾝｷｯﾄ", -1, "PririmexLkcheck", "", "コレクションキットツール", "")
            Else
                ' When PririmexSWCKit.dll is in the folder stored in "06", the items are left to
                ' it.
                If Dir(kitFolder & "\PririmexSWCKit.dll") = "" Then
                    iSwApp.AddMenuItem3(0, addinID, "ライセンス返却@ｺﾚｸｼｮﾝｷｯﾄ", -1, "PririmexLHenkyaku", "", "コレクションキットツール", "")
                    iSwApp.AddMenuItem3(0, addinID, "残期間表示@ｺﾚｸｼｮﾝｷｯﾄ", -1, "PririmexLkcheck", "", "コレクションキットツール", "")
                Else
                    g_AddinMenuSW = 0

                End If
            End If
        End If
        btimeRegkey.Close()

        Return True
    End Function

    ''' <summary>
    ''' The bisector items are always removed, while the licence items are removed only while
    ''' g_AddinMenuSW is 1.
    ''' </summary>
    Public Function DisconnectFromSW() As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.DisconnectFromSW
        iSwApp.RemoveMenu(swDocumentTypes_e.swDocPART, "二等分線作成@ﾕｰﾃｨﾘﾃｨ", "")
        iSwApp.RemoveMenu(swDocumentTypes_e.swDocASSEMBLY, "二等分線作成@ﾕｰﾃｨﾘﾃｨ", "")
        iSwApp.RemoveMenu(swDocumentTypes_e.swDocDRAWING, "二等分線作成@ﾕｰﾃｨﾘﾃｨ", "")


        Dim kitFolder As String
        Dim btimeRegkey As RegistryKey

        If g_AddinMenuSW = 1 Then
            btimeRegkey = Registry.CurrentUser.OpenSubKey("Software\CKIT\" & PROGRAM_ID, True)
            kitFolder = CType(btimeRegkey.GetValue("06", ""), String)
            btimeRegkey.Close()


            If kitFolder <> "" Then
                ' Rechecked at unload; even if the DLL is now present, the items this add-in added
                ' call back into it, so they are removed and the release below still runs.
                If Dir(kitFolder & "\PririmexSWCKit.dll") <> "" Then
                    g_AddinMenuSW = 0
                End If
            End If

            iSwApp.RemoveMenu(swDocumentTypes_e.swDocNONE, "ライセンス返却@ｺﾚｸｼｮﾝｷｯﾄ", "")
            iSwApp.RemoveMenu(swDocumentTypes_e.swDocNONE, "残期間表示@ｺﾚｸｼｮﾝｷｯﾄ", "")

        End If

        '■アドイン終了前のリリース処理
        If Runtime.InteropServices.Marshal.IsComObject(iSwApp) Then Runtime.InteropServices.Marshal.ReleaseComObject(iSwApp)
        ' Released before being set to Nothing so the COM reference count drops at once instead of
        ' waiting for the garbage collector.
        iSwApp = Nothing

        ' クリーンアップ
        GC.Collect()
        ' Collecting twice, with a wait for finalizers after each pass, frees objects that only
        ' became unreachable once their finalizers ran.
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()

        Return True
    End Function

    ''' <summary>
    ''' Calls LicCheck without boot mode, so the library checks run on every click and the 30-second
    ''' shortcut is not used.
    ''' </summary>
    Sub SWBisector()

        If LicCheck(False) = False Then
            MsgBox("ライセンスの取得ができないため実行できません。", vbExclamation, "ＣＡＤ便利ツール")
            Exit Sub
        End If

        Dim myModelDoc As ModelDoc2

        '■現在のドキュメントへアクセス
        myModelDoc = TryCast(SwApp.ActiveDoc, ModelDoc2)

        ' TryCast gives Nothing when no document is open or it is not a ModelDoc2, and that value
        ' goes to CreateBisector unchanged. IsComObject is False for Nothing, so the release below
        ' is then skipped.
        Call CreateBisector(myModelDoc)

        '■アクティブドキュメントのリリース
        If Runtime.InteropServices.Marshal.IsComObject(myModelDoc) Then Runtime.InteropServices.Marshal.ReleaseComObject(myModelDoc)
        myModelDoc = Nothing

    End Sub

    ''' <summary>
    ''' Callback named in the remaining-period menu item; it is Public by default, as name lookup on
    ''' this instance needs.
    ''' </summary>
    Sub PririmexLkcheck()
        Lkcheck()
    End Sub

    ''' <summary>
    ''' Callback named in the licence-return menu item.
    ''' </summary>
    Sub PririmexLHenkyaku()
        Henkyaku()
    End Sub


#End Region

End Class
