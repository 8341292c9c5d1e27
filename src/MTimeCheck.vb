' Gates the add-in on a native licence library and keeps a small per-user registry record under a
' key named by PROGRAM_ID. LicCheck calls the library's environment setup first and its regular
' licence check second, then records success or failure in value "02". Every run of LicCheck
' stamps value "01" with the time of the call. The library's countdown dialog is shown at most
' once per calendar day, tracked in value "03". Lkcheck and Henkyaku expose the dialog and licence
' return directly, and the two classes at the end only hold coordinates.
Imports System.IO
Imports Microsoft.Win32
Imports System.Windows.Forms

Friend Module MTimeCheck
    ''' <summary>
    ''' Names the per-user registry subkey and is passed to every native call, so all stored state
    ''' and every licence call refer to the same product code.
    ''' </summary>
    Public Const PROGRAM_ID As String = "BTKIT0010100SWCK2010"
    ' 1 while this add-in owns the licence-return and remaining-period menu items (SwAddin).
    Public g_AddinMenuSW As Integer

    ''' <summary>
    ''' Every native argument is ByRef, so the callee sees the strings and may replace them; callers
    ''' pass local copies and reset them before each reuse.
    ''' </summary>
    Private Declare Function sShowCountDownDialog Lib "btm64si.dll" (ByRef szProgramID As String, ByRef sMode As String) As Boolean
    Private Declare Function swRegularLicenseCheck2 Lib "btm64si.dll" (ByRef szProgramID As String) As Boolean
    Private Declare Function sEnviromentInitialize Lib "btm64si.dll" (ByRef szProgramID As String, ByRef szTrialOnly As String, ByRef szTarget As String, ByRef szUseDay As String) As Boolean
    Private Declare Function sLicenseReturn Lib "btm64si.dll" (ByRef szProgramID As String) As Boolean

    ''' <summary>
    ''' Parsed from text with the current culture. It is the registry fallback and, on first run,
    ''' the last-countdown time, which is old enough that NeedShowCountDown returns True on the
    ''' first successful check.
    ''' </summary>
    Public ReadOnly DefautDate As Date = CType("2010/03/01", Date)

    ''' <summary>
    ''' Returns True only when both library checks and any countdown dialog succeed. Any exception
    ''' marks failure and returns False, and the Finally block stamps "01" even after an early Exit
    ''' Function.
    ''' </summary>
    Public Function LicCheck(ByVal isBootSequence As Boolean) As Boolean

        Dim bmatureDate As String
        Dim bmsgNo As String

        Try
            Dim lastCheckdate As Date
            Dim lastCheckTimeElapsed As TimeSpan
            Dim lastCheckdateToString As String

            Dim btimeRegkey As RegistryKey
            btimeRegkey = Registry.CurrentUser.OpenSubKey("Software\CKIT\" & PROGRAM_ID, True)
            ' On first run the key is created with the success text in "02", so the boot shortcut
            ' below cannot fire, and the last-countdown time falls back to DefautDate.
            If btimeRegkey Is Nothing Then
                btimeRegkey = Registry.CurrentUser.CreateSubKey("Software\CKIT\" & PROGRAM_ID)
                btimeRegkey.SetValue("01", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                btimeRegkey.SetValue("02", "Collection Kit")
                btimeRegkey.SetValue("03", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                lastCheckdateToString = DefautDate
            Else
                bmatureDate = CType(btimeRegkey.GetValue("01", DefautDate), String)
                bmsgNo = CType(btimeRegkey.GetValue("02", "Colection Kit"), String)
                lastCheckdateToString = CType(btimeRegkey.GetValue("03", DefautDate), String)

                ' Value "01" holds the time the previous LicCheck call ended, written by the
                ' Finally block.
                lastCheckdate = CType(bmatureDate, Date)
                lastCheckTimeElapsed = CType(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"), Date) - lastCheckdate

                ' At boot, a failure recorded within the last 30 seconds is repeated without
                ' calling the library. For example, a failure stamped at 10:00:00 and a boot at
                ' 10:00:20 gives 20 seconds and returns False; a negative span, as after a clock
                ' change, does not match.
                If isBootSequence And bmsgNo = "Colection Kit" And lastCheckTimeElapsed.TotalSeconds >= 0 And lastCheckTimeElapsed.TotalSeconds <= 30 Then
                    LicCheck = False
                    Exit Function
                End If

            End If
            ' ****************************************************
            ' SW の製品コード
            ' ****************************************************

            Dim szProgramID As String
            Dim szTrialOnly As String
            Dim szTarget As String
            Dim szUseDay As String

            szProgramID = PROGRAM_ID
            szTrialOnly = "0"
            szTarget = "SW2020/SW2021/SW2022"
            szUseDay = "30"

            Dim retB As Boolean
            retB = sEnviromentInitialize(szProgramID, szTrialOnly, szTarget, szUseDay)
            ' Each failing step writes the failure text to "02" before leaving, which is what the
            ' boot shortcut reads on the next call.
            If retB = False Then
                btimeRegkey.SetValue("02", "Colection Kit")
                LicCheck = False
                Exit Function
            End If

            Dim regB As Boolean
            szProgramID = PROGRAM_ID
            regB = swRegularLicenseCheck2(szProgramID)
            If regB = False Then
                btimeRegkey.SetValue("02", "Colection Kit")
                LicCheck = False
                Exit Function
            End If

            My.Computer.FileSystem.CreateDirectory("c:\Pririmex_SWUtility")

            ' The success text in "02" turns off the boot shortcut until the next failure.
            btimeRegkey.SetValue("02", "Collection Kit")

            ' Unless a new calendar day has begun since the last countdown, the check succeeds
            ' without a dialog.
            If NeedShowCountDown(CType(lastCheckdateToString, Date)) = False Then
                LicCheck = True
                Exit Function
            End If

            ' The countdown time is stored before the dialog runs, so even if the dialog fails,
            ' the next one waits for the following day.
            btimeRegkey.SetValue("03", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))

            szProgramID = PROGRAM_ID
            szTrialOnly = "0"
            Dim retC As Boolean
            retC = sShowCountDownDialog(szProgramID, szTrialOnly)

            ' The dialog's Boolean becomes the result, so a passed licence check can still return
            ' False here.
            LicCheck = retC

        Catch ex As Exception
            Dim btimeRegkey As RegistryKey
            ' The key may not exist if the exception came before it was opened or created, hence
            ' the Nothing check.
            btimeRegkey = Registry.CurrentUser.OpenSubKey("Software\CKIT\" & PROGRAM_ID, True)
            If btimeRegkey Is Nothing = False Then btimeRegkey.SetValue("02", "Colection Kit")
            LicCheck = False

        Finally
            Dim btimeRegkey As RegistryKey
            btimeRegkey = Registry.CurrentUser.OpenSubKey("Software\CKIT\" & PROGRAM_ID, True)
            If btimeRegkey Is Nothing = False Then btimeRegkey.SetValue("01", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))

        End Try

    End Function

    ''' <summary>
    ''' Shows the library's remaining-period dialog, as LicCheck's countdown step does.
    ''' </summary>
    Public Sub Lkcheck()
        Dim szProgramID As String = PROGRAM_ID
        Dim szTrialOnly As String = "0"
        Try
            If sShowCountDownDialog(szProgramID, szTrialOnly) Then Exit Sub
        Catch ex As Exception
        End Try
        ' Reached when the call returns False or throws; the exception is swallowed and only this
        ' message is shown.
        MsgBox("ライセンスの残期間が表示できません。", vbExclamation, "ＣＡＤ便利ツール")
    End Sub

    ''' <summary>
    ''' Asks the library to return the licence of PROGRAM_ID.
    ''' </summary>
    Public Sub Henkyaku()
        Dim szProgramID As String = PROGRAM_ID
        Try
            If sLicenseReturn(szProgramID) Then Exit Sub
        Catch ex As Exception
        End Try
        ' Same fallback as Lkcheck: a False result and an exception both lead here.
        MsgBox("ライセンスの返却ができません。", vbExclamation, "ＣＡＤ便利ツール")
    End Sub

    ''' <summary>
    ''' Measures from midnight of the stored day, so any later calendar day counts. A last check at
    ''' 23:50 and a current time of 00:10 the next day give 24 h 10 min, so Days = 1 and the result
    ''' is True; any time on the same day gives Days = 0 and False.
    ''' </summary>
    Private Function NeedShowCountDown(ByVal lastCheckdate As Date) As Boolean
        Return (CType(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"), Date) - lastCheckdate.Date).Days > 0
    End Function
End Module

Public Class Point2Class
    Public x1 As Double
    Public y1 As Double
    Public x2 As Double
    Public y2 As Double
End Class

Public Class Point3DClass
    Public x As Double
    Public y As Double
    Public z As Double
    Public retint As Integer
End Class
