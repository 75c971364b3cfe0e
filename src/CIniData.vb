''' <summary>
''' The settings of the program, read from the INI file at CIniFile's default path
''' ("&lt;application folder&gt;\&lt;application title&gt;.ini").
''' </summary>
Public Class CIniData

#Region "セクション"
    ''' <summary>
    ''' Each property's initial value is what LoadINIFile keeps when the key is absent.
    ''' </summary>
    Public Class CSectionApplication
        ''' <summary>Full path of the log file; empty turns logging off.</summary>
        Public Property LogFilePath As String = ""
        Public Property AutoActiveWaitTimeSec As Integer = 0
        Public Property AutoActiveType As CActivationWindow.EAutoActiveType = CActivationWindow.EAutoActiveType.Activate
        Public Property AutoActiveRetryCount As Integer = 3
    End Class

    Public Class CSectionNetwork
        Public Property ServerFlag As Boolean = False
        Public Property ClientFlag As Boolean = False
        Public Property Host As String = "127.0.0.1"
        Public Property Port As Integer = 50000
    End Class

    ''' <summary>
    ''' One object per [Player_N] section, in order of N. HotKey carries the key together with its
    ''' Control, Shift and Alt flags, which CHotKey.Register splits into modifiers.
    ''' </summary>
    Public Class CSectionPlayer_N
        Public Property Caption As String = ""
        Public Property HotKey As Keys = Keys.None
        Public Property DataFormat As String = "ChangePlayer,{0},{1}"
        Public Property VID As String = "{PlayerSelector}"
    End Class
#End Region

#Region "変数"
    Private Const SECTION_APPLICATION As String = "Application"
    Private Const SECTION_NETWORK As String = "Network"
    Private Const SECTION_FORM As String = "Form"
    ''' <summary>
    ''' String.Format puts the player's number here, so 1 gives "Player_1".
    ''' </summary>
    Private Const SECTION_PLAYER_N As String = "Player_{0}"

    Private mIniFile As New CIniFile
    Private mSectionApplication As New CSectionApplication
    Private mSectionNetwork As New CSectionNetwork
    Private mSectionPlayerList As New List(Of CSectionPlayer_N)
#End Region

#Region "プロパティ"
    Public ReadOnly Property SectionApplication() As CSectionApplication
        Get
            Return mSectionApplication
        End Get
    End Property

    Public ReadOnly Property SectionNetwork() As CSectionNetwork
        Get
            Return mSectionNetwork
        End Get
    End Property

    Public ReadOnly Property SectionPlayerList() As List(Of CSectionPlayer_N)
        Get
            Return mSectionPlayerList
        End Get
    End Property
#End Region

#Region "読み込み"
    Public Sub LoadINIFile()
        With mSectionApplication
            ' This key falls back to the empty string, not to the current value. As IniTests
            ' shows, a relative path is resolved against the application's base folder.
            .LogFilePath = mIniFile.GetINIFilePath(SECTION_APPLICATION, "LogFilePath", "")
            ' Each read falls back to the property's current value, so on a second LoadINIFile of
            ' the same object a key that has gone keeps what the first call read, not the class
            ' default.
            .AutoActiveWaitTimeSec = mIniFile.GetINIValue(SECTION_APPLICATION, "AutoActiveWaitTimeSec", .AutoActiveWaitTimeSec)
            ' The number is cast without a check. So 1 gives ForegroundWindow, and a number such
            ' as 5 is kept; CActivationWindow then takes its Activate branch, since it tests only
            ' for ForegroundWindow.
            .AutoActiveType = CType(mIniFile.GetINIValue(SECTION_APPLICATION, "AutoActiveType", CInt(.AutoActiveType)), CActivationWindow.EAutoActiveType)
            ' As a retryCount for CActivationWindow.ActivationWindow, the default 3 means 1 + 3 =
            ' 4 tries of up to 200 ms each before it returns -1.
            .AutoActiveRetryCount = mIniFile.GetINIValue(SECTION_APPLICATION, "AutoActiveRetryCount", .AutoActiveRetryCount)
        End With

        With mSectionNetwork
            .ServerFlag = mIniFile.GetINIValue(SECTION_NETWORK, "ServerFlag", .ServerFlag)
            .ClientFlag = mIniFile.GetINIValue(SECTION_NETWORK, "ClientFlag", .ClientFlag)
            .Host = mIniFile.GetINIValue(SECTION_NETWORK, "Host", .Host)
            .Port = mIniFile.GetINIValue(SECTION_NETWORK, "Port", .Port)
        End With

        ' Player_1, Player_2, ... up to the first section that is missing (one that lists no key).
        mSectionPlayerList.Clear()
        ' Numbering starts at 1 and a gap ends the list: with Player_1, Player_2 and Player_4,
        ' only the first two are read.
        Dim number As Integer = 1
        Do
            Dim sectionName As String = String.Format(SECTION_PLAYER_N, number)
            If mIniFile.GetINIValue(sectionName, Nothing) = "" Then
                Exit Do
            End If

            Dim sectionPlayer As New CSectionPlayer_N
            With sectionPlayer
                .Caption = mIniFile.GetINIValue(sectionName, "Caption", .Caption)
                ' Names of the Keys enumeration, as "F1" or "Control, F2"; empty or unknown is None.
                [Enum].TryParse(mIniFile.GetINIValue(sectionName, "HotKey", ""), True, .HotKey)
                .DataFormat = mIniFile.GetINIValue(sectionName, "DataFormat", .DataFormat)
                .VID = mIniFile.GetINIValue(sectionName, "VID", .VID)
            End With
            mSectionPlayerList.Add(sectionPlayer)
            number += 1
        Loop
    End Sub
#End Region

#Region "フォーム"
    Public Sub LoadFormSettings(ByVal form As Form)
        ' Each fallback is the form's present value, so with only Left=40 in the file the form
        ' moves but keeps its size.
        form.SetBounds(mIniFile.GetINIValue(SECTION_FORM, "Left", form.Left), _
                       mIniFile.GetINIValue(SECTION_FORM, "Top", form.Top), _
                       mIniFile.GetINIValue(SECTION_FORM, "Width", form.Width), _
                       mIniFile.GetINIValue(SECTION_FORM, "Height", form.Height))
    End Sub

    Public Sub SaveFormSettings(ByVal form As Form)
        ' A minimised or maximised window keeps its normal bounds.
        Dim bounds As Rectangle = If(form.WindowState = FormWindowState.Normal, form.Bounds, form.RestoreBounds)
        ' As the tests show, SetINIValue rewrites an existing key where it stands and adds a new
        ' one at the end of its section, so the file's other lines stay in place.
        mIniFile.SetINIValue(SECTION_FORM, "Left", bounds.Left)
        mIniFile.SetINIValue(SECTION_FORM, "Top", bounds.Top)
        mIniFile.SetINIValue(SECTION_FORM, "Width", bounds.Width)
        mIniFile.SetINIValue(SECTION_FORM, "Height", bounds.Height)
    End Sub
#End Region

End Class
