' Keeps the application's settings in memory and saves them to one plain-text file, one value per
' line, where a value's position decides which field it belongs to. Assigning SettingsFile starts
' everything: an existing file is parsed by ReadFile, and a missing one is created and filled by
' SetAlltoDefault, which saves through UpdateSettings. ReadFile and UpdateSettings share one index
' layout. In it, rows 1-4 of the ten temperature rows sit at 13-16, rows 5-10 at 25-30, and
' optional values and rules follow index 35. Most setters change memory only; CupProperties and
' SetMaxTemps save at once, and other changes need an UpdateSettings call.
Imports CDat
Imports System.IO
Imports System.Windows.Forms
''' <summary>
''' Each save truncates and rewrites the whole file with no locking, so when two instances share a
''' path the last one to save wins.
''' </summary>
Public Class CSettings
#Region "Setup File"
    ''' <summary>
    ''' Path of the settings file, set only through SettingsFile. ReadFile, Refresh and
    ''' UpdateSettings all open it, so it must be assigned before any of them runs.
    ''' </summary>
    Dim mSettingsFile As String
    ''' <summary>
    ''' Display flags kept as integers behind the Boolean Show properties. They are never written to
    ''' or read from the file, so they change only through their setters or SetAlltoDefault.
    ''' </summary>
    Dim mShowbean As Int32 = 1, mShowDrum As Int32 = 1, mShowExht As Int32 = 1, mShowFlue As Int32 = 1

    ''' <summary>
    ''' Upper temperature limits at file indexes 0-3, exposed read-only. Only SetMaxTemps, ReadFile
    ''' and SetAlltoDefault change them.
    ''' </summary>
    Dim MaxBT As Integer = 270, MaxDT As Integer = 270, MaxET As Int32 = 270, MaxFT As Int32 = 270
    Dim mLoadTemp As Int32 = 270
    ''' <summary>
    ''' Load temperature that SetAlltoDefault applies. It differs from the 270 that mLoadTemp starts
    ''' with, so a freshly created file stores 265 at index 4.
    ''' </summary>
    Dim DefLoadTemp As Int32 = 265
    ''' <summary>
    ''' Stored as raw text at index 38; a file with fewer lines loads it as an empty string.
    ''' </summary>
    Dim mDataPort As String
    Dim mWindowX As Int32 = 10, mWindowY As Int32 = 10, mWindowSizeX As Int32 = 907, mWindowSizeY As Int32 = 516
    Dim mWindowState As Int32 = 0
    Dim mGraphViewType As Int32 = 0
    Dim mGraphLineSize As Int32 = 1
    Dim mCupProperties As String

    ''' <summary>
    ''' Stored at index 19. UpdateSettings sets it to 0 before every save, so the 1 here lasts only
    ''' until the first write, and a newly created file already holds 0.
    ''' </summary>
    Public FirstRun As Int32 = 1
    Public ShowConnectDialog As Int32 = 1
    ''' <summary>
    ''' UseGasFanControl, GasValue and FanValue are set by SetGasFanControl and stored at indexes
    ''' 21-23; DrumSpeedValue is stored at 39.
    ''' </summary>
    Public UseGasFanControl As Int32 = 0
    Public GasValue As Int32 = 0
    Public FanValue As Int32 = 0
    Public DrumSpeedValue As Int32 = 0
    Public TempControl As Int32
    Public TempDelay As Int32
    ''' <summary>
    ''' Each of the ten temperature rows has five fields: Use (1 on, 0 off), Min, Max, Gas and Fan.
    ''' Each row is saved as one comma-separated line in that order, and TempControls sets a whole
    ''' row by enum value.
    ''' </summary>
    Public Use1 As Int32
    Public Min1 As Int32
    Public Max1 As Int32
    Public Gas1 As Int32
    Public Fan1 As Int32

    Public Use2 As Int32
    Public Min2 As Int32
    Public Max2 As Int32
    Public Gas2 As Int32
    Public Fan2 As Int32

    Public Use3 As Int32
    Public Min3 As Int32
    Public Max3 As Int32
    Public Gas3 As Int32
    Public Fan3 As Int32

    Public Use4 As Int32
    Public Min4 As Int32
    Public Max4 As Int32
    Public Gas4 As Int32
    Public Fan4 As Int32

    Public Use5 As Int32
    Public Min5 As Int32
    Public Max5 As Int32
    Public Gas5 As Int32
    Public Fan5 As Int32

    Public Use6 As Int32
    Public Min6 As Int32
    Public Max6 As Int32
    Public Gas6 As Int32
    Public Fan6 As Int32


    Public Use7 As Int32
    Public Min7 As Int32
    Public Max7 As Int32
    Public Gas7 As Int32
    Public Fan7 As Int32


    Public Use8 As Int32
    Public Min8 As Int32
    Public Max8 As Int32
    Public Gas8 As Int32
    Public Fan8 As Int32


    Public Use9 As Int32
    Public Min9 As Int32
    Public Max9 As Int32
    Public Gas9 As Int32
    Public Fan9 As Int32

    Public Use10 As Int32
    Public Min10 As Int32
    Public Max10 As Int32
    Public Gas10 As Int32
    Public Fan10 As Int32

    ''' <summary>
    ''' Backs TemperatureUnit and is stored at index 37; a file without that line loads it as 0.
    ''' </summary>
    Public TempUnit As Int32

    Public Property TemperatureUnit() As Int32
        Get
            Return TempUnit
        End Get
        Set(ByVal value As Int32)
            TempUnit = value
        End Set
    End Property
    ''' <summary>
    ''' Chooses the row in TempControls: Chk1 maps to the fields ending in 1, and so on through
    ''' Chk10 to those ending in 10.
    ''' </summary>
    Public Enum RoastUnits
        Chk1
        Chk2
        Chk3
        Chk4
        Chk5
        Chk6
        Chk7
        Chk8
        Chk9
        Chk10
    End Enum

    Public Func As New CFunctions
    ''' <summary>
    ''' Rebuilt by ReadFile from index 40 or by ListviewToRules, and written back by UpdateSettings
    ''' through RulesToString.
    ''' </summary>
    Public Rules As New List(Of CFunctions.Rule)

    Public RoasterType As Int32

    Dim mGraphMinTime As Int32
    Dim mRoRSensitivity As Int32
    Dim mGraphY As Int32

    Dim mGraphRoRYPos As Int32
    Dim mGraphRoRYNeg As Int32
    Dim mUseDelta As Int32
    Public DefDumpTemp As Int32 = 150

#End Region
    ''' <summary>
    ''' Leaves every field at its initial value; no file is touched until SettingsFile is assigned.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' GraphMinTime, RoRSensitivity, GraphY, GraphRoRYPos and GraphRoRYNeg only store values. They
    ''' are saved at indexes 31-35 and reset to 25, 1, 400, 40 and 40 by SetAlltoDefault.
    ''' </summary>
    Public Property GraphY() As Int32
        Get
            Return mGraphY
        End Get
        Set(ByVal value As Int32)
            mGraphY = value
        End Set
    End Property

    Public Property GraphRoRYPos() As Int32
        Get
            Return mGraphRoRYPos
        End Get
        Set(ByVal value As Int32)
            mGraphRoRYPos = value
        End Set
    End Property
    Public Property GraphRoRYNeg() As Int32
        Get
            Return mGraphRoRYNeg
        End Get
        Set(ByVal value As Int32)
            mGraphRoRYNeg = value
        End Set
    End Property

    Public Property GraphMinTime() As Int32
        Get
            Return mGraphMinTime
        End Get
        Set(ByVal value As Int32)
            mGraphMinTime = value
        End Set
    End Property

    Public Property RoRSensitivity() As Int32
        Get
            Return mRoRSensitivity
        End Get
        Set(ByVal value As Int32)
            mRoRSensitivity = value
        End Set
    End Property

    Public Property SettingsFile() As String
        Get
            Return mSettingsFile
        End Get
        Set(ByVal value As String)
            mSettingsFile = value
            ' Parsing an existing file never leaves it half-loaded: a parse error inside ReadFile
            ' resets to defaults and rewrites the file.
            If File.Exists(value) Then
                ReadFile()
            Else
                ' Disposing the new stream at once releases the handle, so that UpdateSettings,
                ' reached through SetAlltoDefault, can open the same path for writing.
                File.Create(value).Dispose()
                SetAlltoDefault()

            End If
        End Set
    End Property

    Public Property DataPort() As String
        Get
            Return mDataPort
        End Get
        Set(ByVal value As String)
            mDataPort = value
        End Set
    End Property

    ''' <summary>
    ''' CInt(True) is -1 in Visual Basic, so the setter stores -1 or 0. The getter treats any
    ''' non-zero value, including the initial 1, as True.
    ''' </summary>
    Public Property Showbean() As Boolean
        Get
            Return CBool(mShowbean)
        End Get
        Set(ByVal value As Boolean)
            mShowbean = CInt(value)
        End Set
    End Property

    Public Property ShowDrum() As Boolean
        Get
            Return CBool(mShowDrum)
        End Get
        Set(ByVal value As Boolean)
            mShowDrum = CInt(value)
        End Set
    End Property

    Public Property ShowExht() As Boolean
        Get
            Return CBool(mShowExht)
        End Get
        Set(ByVal value As Boolean)
            mShowExht = CInt(value)
        End Set
    End Property

    Public Property ShowFlue() As Boolean
        Get
            Return CBool(mShowFlue)
        End Get
        Set(ByVal value As Boolean)
            mShowFlue = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' The four limits are read-only here; SetMaxTemps changes them together and saves.
    ''' </summary>
    Public ReadOnly Property MaxBeanTemp() As Int32
        Get
            Return MaxBT
        End Get
    End Property
    Public ReadOnly Property MaxDrumTemp() As Int32
        Get
            Return MaxDT
        End Get
    End Property
    Public ReadOnly Property MaxExhtTemp() As Int32
        Get
            Return MaxET
        End Get
    End Property
    Public ReadOnly Property MaxFlueTemp() As Int32
        Get
            Return MaxFT
        End Get
    End Property
    Public Property LoadTemp() As Int32
        Get
            Return mLoadTemp
        End Get
        Set(ByVal value As Int32)
            mLoadTemp = value
        End Set
    End Property

    ''' <summary>
    ''' Window geometry lives at indexes 5-9 in the order state, X, Y, width, height, and the graph
    ''' view type and line size follow at 10 and 11.
    ''' </summary>
    Public Property WindowX() As Int32
        Get
            Return mWindowX
        End Get
        Set(ByVal value As Int32)
            mWindowX = value
        End Set
    End Property
    Public Property WindowY() As Int32
        Get
            Return mWindowY
        End Get
        Set(ByVal value As Int32)
            mWindowY = value
        End Set
    End Property
    Public Property WindowSizeX() As Int32
        Get
            Return mWindowSizeX
        End Get
        Set(ByVal value As Int32)
            mWindowSizeX = value
        End Set
    End Property
    Public Property WindowSizeY() As Int32
        Get
            Return mWindowSizeY
        End Get
        Set(ByVal value As Int32)
            mWindowSizeY = value
        End Set
    End Property
    Public Property WindowState() As Int32
        Get
            Return mWindowState
        End Get
        Set(ByVal value As Int32)
            mWindowState = value
        End Set
    End Property
    Public Property GraphViewType() As Int32
        Get
            Return mGraphViewType
        End Get
        Set(ByVal value As Int32)
            mGraphViewType = value
        End Set
    End Property


    Public Property GraphLineSize() As Int32
        Get
            Return mGraphLineSize
        End Get
        Set(ByVal value As Int32)
            mGraphLineSize = value
        End Set
    End Property

    Public Property CupProperties() As String
        Get
            Return mCupProperties
        End Get
        Set(ByVal value As String)
            mCupProperties = value
            ' Saving on every assignment writes the whole file, so any unsaved change to another
            ' field is persisted along with it.
            UpdateSettings()
        End Set
    End Property
    ''' <summary>
    ''' Stored at index 36; a file without that line loads it as 0.
    ''' </summary>
    Public Property UseDelta() As Int32
        Get
            Return mUseDelta
        End Get
        Set(ByVal value As Int32)
            mUseDelta = value
        End Set
    End Property


    ''' <summary>
    ''' Stores one row's values in memory without saving. InUse becomes 1 or 0 to match the file
    ''' format. An integer cast to RoastUnits outside 0-9 falls to Case Else and changes nothing.
    ''' </summary>
    Public Sub TempControls(ByVal RoastMeasurement As RoastUnits, ByVal InUse As Boolean, ByVal MinTemp As Int32, ByVal MaxTemp As Int32, ByVal Gas As Int32, ByVal Fan As Int32)
        Select Case RoastMeasurement
            Case RoastUnits.Chk1
                If InUse Then
                    Use1 = 1
                Else
                    Use1 = 0
                End If
                Min1 = MinTemp
                Max1 = MaxTemp
                Gas1 = Gas
                Fan1 = Fan
            Case RoastUnits.Chk2
                If InUse Then
                    Use2 = 1
                Else
                    Use2 = 0
                End If
                Min2 = MinTemp
                Max2 = MaxTemp
                Gas2 = Gas
                Fan2 = Fan
            Case RoastUnits.Chk3
                If InUse Then
                    Use3 = 1
                Else
                    Use3 = 0
                End If
                Min3 = MinTemp
                Max3 = MaxTemp
                Gas3 = Gas
                Fan3 = Fan
            Case RoastUnits.Chk4
                If InUse Then
                    Use4 = 1
                Else
                    Use4 = 0
                End If
                Min4 = MinTemp
                Max4 = MaxTemp
                Gas4 = Gas
                Fan4 = Fan
            Case RoastUnits.Chk5
                If InUse Then
                    Use5 = 1
                Else
                    Use5 = 0
                End If
                Min5 = MinTemp
                Max5 = MaxTemp
                Gas5 = Gas
                Fan5 = Fan
            Case RoastUnits.Chk6
                If InUse Then
                    Use6 = 1
                Else
                    Use6 = 0
                End If
                Min6 = MinTemp
                Max6 = MaxTemp
                Gas6 = Gas
                Fan6 = Fan
            Case RoastUnits.Chk7
                If InUse Then
                    Use7 = 1
                Else
                    Use7 = 0
                End If
                Min7 = MinTemp
                Max7 = MaxTemp
                Gas7 = Gas
                Fan7 = Fan
            Case RoastUnits.Chk8
                If InUse Then
                    Use8 = 1
                Else
                    Use8 = 0
                End If
                Min8 = MinTemp
                Max8 = MaxTemp
                Gas8 = Gas
                Fan8 = Fan
            Case RoastUnits.Chk9
                If InUse Then
                    Use9 = 1
                Else
                    Use9 = 0
                End If
                Min9 = MinTemp
                Max9 = MaxTemp
                Gas9 = Gas
                Fan9 = Fan
            Case RoastUnits.Chk10
                If InUse Then
                    Use10 = 1
                Else
                    Use10 = 0
                End If
                Min10 = MinTemp
                Max10 = MaxTemp
                Gas10 = Gas
                Fan10 = Fan
            Case Else
                Exit Sub
        End Select
    End Sub


    ''' <summary>
    ''' Re-reads the file and replaces in-memory values of every stored field, discarding unsaved
    ''' changes; the Show flags are not in the file and keep their values. A parse error resets to
    ''' defaults instead.
    ''' </summary>
    Public Sub Refresh()

        ReadFile()
    End Sub

    ''' <summary>
    ''' Sets the four limits and the load temperature, then saves the whole file at once.
    ''' </summary>
    Public Sub SetMaxTemps(ByVal BeanTemp As Int32, ByVal DrumTemp As Int32, ByVal ExhtTemp As Int32, ByVal FlueTemp As Int32, ByVal LoadTemp As Int32)
        MaxBT = BeanTemp
        MaxDT = DrumTemp
        MaxET = ExhtTemp
        MaxFT = FlueTemp
        mLoadTemp = LoadTemp
        UpdateSettings()
    End Sub

    Private Sub ReadFile()
        Dim SettingsFile As StreamReader
        Dim SettBuff As String = ""
        Dim TempD1 As String() = Nothing
        Dim TempD2 As String() = Nothing
        Dim TempD3 As String() = Nothing
        Dim TempD4 As String() = Nothing
        Dim TempD5 As String() = Nothing
        Dim TempD6 As String() = Nothing
        Dim TempD7 As String() = Nothing
        Dim TempD8 As String() = Nothing
        Dim TempD9 As String() = Nothing
        Dim TempD10 As String() = Nothing
        Dim RuleTokens As String()
        Dim Counter As Integer
        Dim rule As CFunctions.Rule
        Dim RuleData As String()

        ' The file is opened and read before the Try, so a missing or locked file raises to the
        ' caller instead of falling back to defaults.
        SettingsFile = New StreamReader(mSettingsFile)
        SettBuff = SettingsFile.ReadToEnd
        SettingsFile.Close()
        SettingsFile.Dispose()
        Try
            Dim T() As String
            ' The line break after the last value ends the file and adds no token.
            T = SettBuff.TrimEnd(vbCrLf.ToCharArray()).Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)

            ' Indexes 0-35 are required.
            MaxBT = CInt(T(0))
            MaxDT = CInt(T(1))
            MaxET = CInt(T(2))
            MaxFT = CInt(T(3))
            mLoadTemp = CInt(T(4))
            mWindowState = CInt(T(5))
            mWindowX = CInt(T(6))
            mWindowY = CInt(T(7))
            mWindowSizeX = CInt(T(8))
            mWindowSizeY = CInt(T(9))
            mGraphViewType = CInt(T(10))
            mGraphLineSize = CInt(T(11))
            ' Cup properties are kept as raw text, so they must not contain a line break, or every
            ' later index would shift by one.
            mCupProperties = T(12)
            If mCupProperties = "" Then
                mCupProperties = ""
            End If

            ' Each row line must split into five values (Use, Min, Max, Gas, Fan); a line with
            ' fewer raises, and the whole read falls back to defaults.
            TempD1 = Split(T(13), ",")
            TempD2 = Split(T(14), ",")
            TempD3 = Split(T(15), ",")
            TempD4 = Split(T(16), ",")

            Use1 = CInt(TempD1(0))
            Min1 = CInt(TempD1(1))
            Max1 = CInt(TempD1(2))
            Gas1 = CInt(TempD1(3))
            Fan1 = CInt(TempD1(4))

            Use2 = CInt(TempD2(0))
            Min2 = CInt(TempD2(1))
            Max2 = CInt(TempD2(2))
            Gas2 = CInt(TempD2(3))
            Fan2 = CInt(TempD2(4))

            Use3 = CInt(TempD3(0))
            Min3 = CInt(TempD3(1))
            Max3 = CInt(TempD3(2))
            Gas3 = CInt(TempD3(3))
            Fan3 = CInt(TempD3(4))

            Use4 = CInt(TempD4(0))
            Min4 = CInt(TempD4(1))
            Max4 = CInt(TempD4(2))
            Gas4 = CInt(TempD4(3))
            Fan4 = CInt(TempD4(4))

            ' Indexes 17-24 sit between the first four rows and the last six, in the order
            ' UpdateSettings writes them.
            TempControl = CInt(T(17))
            TempDelay = CInt(T(18))
            FirstRun = CInt(T(19))
            ShowConnectDialog = CInt(T(20))
            UseGasFanControl = CInt(T(21))
            GasValue = CInt(T(22))
            FanValue = CInt(T(23))
            RoasterType = CInt(T(24))
            SettBuff = ""

            ' Rows 1-4 are split and assigned again here along with rows 5-10 from indexes 25-30;
            ' the values are the same as in the first pass.
            TempD1 = Split(T(13), ",")
            TempD2 = Split(T(14), ",")
            TempD3 = Split(T(15), ",")
            TempD4 = Split(T(16), ",")
            TempD5 = Split(T(25), ",")
            TempD6 = Split(T(26), ",")
            TempD7 = Split(T(27), ",")
            TempD8 = Split(T(28), ",")
            TempD9 = Split(T(29), ",")
            TempD10 = Split(T(30), ",")

            Use1 = CInt(TempD1(0))
            Min1 = CInt(TempD1(1))
            Max1 = CInt(TempD1(2))
            Gas1 = CInt(TempD1(3))
            Fan1 = CInt(TempD1(4))

            Use2 = CInt(TempD2(0))
            Min2 = CInt(TempD2(1))
            Max2 = CInt(TempD2(2))
            Gas2 = CInt(TempD2(3))
            Fan2 = CInt(TempD2(4))

            Use3 = CInt(TempD3(0))
            Min3 = CInt(TempD3(1))
            Max3 = CInt(TempD3(2))
            Gas3 = CInt(TempD3(3))
            Fan3 = CInt(TempD3(4))

            Use4 = CInt(TempD4(0))
            Min4 = CInt(TempD4(1))
            Max4 = CInt(TempD4(2))
            Gas4 = CInt(TempD4(3))
            Fan4 = CInt(TempD4(4))

            Use5 = CInt(TempD5(0))
            Min5 = CInt(TempD5(1))
            Max5 = CInt(TempD5(2))
            Gas5 = CInt(TempD5(3))
            Fan5 = CInt(TempD5(4))

            Use6 = CInt(TempD6(0))
            Min6 = CInt(TempD6(1))
            Max6 = CInt(TempD6(2))
            Gas6 = CInt(TempD6(3))
            Fan6 = CInt(TempD6(4))

            Use7 = CInt(TempD7(0))
            Min7 = CInt(TempD7(1))
            Max7 = CInt(TempD7(2))
            Gas7 = CInt(TempD7(3))
            Fan7 = CInt(TempD7(4))

            Use8 = CInt(TempD8(0))
            Min8 = CInt(TempD8(1))
            Max8 = CInt(TempD8(2))
            Gas8 = CInt(TempD8(3))
            Fan8 = CInt(TempD8(4))

            Use9 = CInt(TempD9(0))
            Min9 = CInt(TempD9(1))
            Max9 = CInt(TempD9(2))
            Gas9 = CInt(TempD9(3))
            Fan9 = CInt(TempD9(4))

            Use10 = CInt(TempD10(0))
            Min10 = CInt(TempD10(1))
            Max10 = CInt(TempD10(2))
            Gas10 = CInt(TempD10(3))
            Fan10 = CInt(TempD10(4))

            TempControl = CInt(T(17))
            TempDelay = CInt(T(18))
            FirstRun = CInt(T(19))
            ShowConnectDialog = CInt(T(20))
            UseGasFanControl = CInt(T(21))
            GasValue = CInt(T(22))
            FanValue = CInt(T(23))
            RoasterType = CInt(T(24))
            GraphMinTime = CInt(T(31))
            RoRSensitivity = CInt(T(32))
            GraphY = CInt(T(33))
            GraphRoRYPos = CInt(T(34))
            GraphRoRYNeg = CInt(T(35))

            ' Indexes 36-39 are optional. A shorter file gets 0 for UseDelta and TempUnit, an
            ' empty data port, and a drum speed of 0, not the 100 that SetAlltoDefault uses.
            If T.Count > 36 Then
                mUseDelta = CInt(T(36))
            Else
                mUseDelta = 0
            End If

            If T.Count > 37 Then
                TempUnit = CInt(T(37))
            Else
                TempUnit = 0
            End If

            If T.Count > 38 Then
                mDataPort = T(38)
            Else
                mDataPort = ""
            End If

            If T.Count > 39 Then
                DrumSpeedValue = CInt(T(39))
            Else
                DrumSpeedValue = 0
            End If

            ' Rules are emptied before parsing. A file without index 40 therefore loads with no
            ' rules, and that includes a file whose empty rule line was removed by the TrimEnd
            ' above.
            Rules.Clear()
            ' Rules are read from index 40 as RulesToString writes them: seven comma-terminated
            ' values a rule.
            If T.Count > 40 Then
                RuleTokens = Split(T(40), ",")
                ' The last piece of the split is the empty one after the final comma.
                For Counter = 0 To RuleTokens.Count - 8 Step 7
                    ' With two rules, T(40) splits into 15 tokens, so the loop runs for Counter 0
                    ' and 7, and each pass reads seven values from there. With 12 tokens it runs
                    ' only for 0, so fewer than seven trailing values are ignored.
                    rule = New CFunctions.Rule
                    ' Skip copies the tail from Counter onward, and only its first seven entries
                    ' are read.
                    RuleData = RuleTokens.Skip(Counter).ToArray()
                    If RuleTokens.Count > 0 Then
                        rule.isEnabled = CInt(RuleData(0))
                        rule.FromTemp = CInt(RuleData(1))
                        rule.ToTemp = CInt(RuleData(2))
                        rule.Gas = CInt(RuleData(3))
                        rule.Fan = CInt(RuleData(4))
                        rule.DrumSpeed = CInt(RuleData(5))
                        rule.Instances = CInt(RuleData(6))
                        Rules.Add(rule)
                    End If
                Next
            End If

            SettBuff = ""
            SettingsFile.Dispose()
        Catch ex As Exception
            ' Any parse error resets the fields SetAlltoDefault covers and rewrites the file. The
            ' fields it leaves alone keep whatever the partial read had assigned when the error
            ' occurred.
            SettingsFile.Dispose()
            SetAlltoDefault()
        End Try

    End Sub

    ''' <summary>
    ''' Rewrites the whole file. The write order here is the index layout ReadFile expects, so a new
    ''' value must be added at the same position in both, and placing it at the end keeps shorter
    ''' files loadable.
    ''' </summary>
    Public Sub UpdateSettings()
        ' Passing False truncates existing content. The writer is created before the Try, so if
        ' opening fails the exception is raised before any field is changed or written.
        Dim SettingsFile As New StreamWriter(mSettingsFile, False)
        Try
            ' Every save marks the first run as over.
            FirstRun = 0
            SettingsFile.WriteLine(MaxBT)
            SettingsFile.WriteLine(MaxDT)
            SettingsFile.WriteLine(MaxET)
            SettingsFile.WriteLine(MaxFT)
            SettingsFile.WriteLine(mLoadTemp)
            SettingsFile.WriteLine(mWindowState)
            SettingsFile.WriteLine(mWindowX)
            SettingsFile.WriteLine(mWindowY)
            SettingsFile.WriteLine(mWindowSizeX)
            SettingsFile.WriteLine(mWindowSizeY)
            SettingsFile.WriteLine(mGraphViewType)
            ' Index 11.
            SettingsFile.WriteLine(mGraphLineSize)
            SettingsFile.WriteLine(mCupProperties)
            ' Rows 1-4 go at indexes 13-16 as Use,Min,Max,Gas,Fan; for example, an active row from
            ' 180 to 200 with gas 50 and fan 60 becomes 1,180,200,50,60.
            SettingsFile.WriteLine(Use1 & "," & Min1 & "," & Max1 & "," & Gas1 & "," & Fan1)
            SettingsFile.WriteLine(Use2 & "," & Min2 & "," & Max2 & "," & Gas2 & "," & Fan2)
            SettingsFile.WriteLine(Use3 & "," & Min3 & "," & Max3 & "," & Gas3 & "," & Fan3)
            SettingsFile.WriteLine(Use4 & "," & Min4 & "," & Max4 & "," & Gas4 & "," & Fan4)
            SettingsFile.WriteLine(TempControl)
            SettingsFile.WriteLine(TempDelay)
            SettingsFile.WriteLine(FirstRun)
            SettingsFile.WriteLine(ShowConnectDialog)
            SettingsFile.WriteLine(UseGasFanControl)
            SettingsFile.WriteLine(GasValue)
            SettingsFile.WriteLine(FanValue)
            SettingsFile.WriteLine(RoasterType)
            ' Rows 5-10 follow the scalar values at indexes 25-30.
            SettingsFile.WriteLine(Use5 & "," & Min5 & "," & Max5 & "," & Gas5 & "," & Fan5)
            SettingsFile.WriteLine(Use6 & "," & Min6 & "," & Max6 & "," & Gas6 & "," & Fan6)
            SettingsFile.WriteLine(Use7 & "," & Min7 & "," & Max7 & "," & Gas7 & "," & Fan7)
            SettingsFile.WriteLine(Use8 & "," & Min8 & "," & Max8 & "," & Gas8 & "," & Fan8)
            SettingsFile.WriteLine(Use9 & "," & Min9 & "," & Max9 & "," & Gas9 & "," & Fan9)
            SettingsFile.WriteLine(Use10 & "," & Min10 & "," & Max10 & "," & Gas10 & "," & Fan10)
            SettingsFile.WriteLine(GraphMinTime)
            SettingsFile.WriteLine(RoRSensitivity)
            SettingsFile.WriteLine(GraphY)
            SettingsFile.WriteLine(GraphRoRYPos)
            SettingsFile.WriteLine(GraphRoRYNeg)
            SettingsFile.WriteLine(mUseDelta)
            SettingsFile.WriteLine(TempUnit)
            If mDataPort = "" Then
                mDataPort = ""

            End If
            ' Written as raw text at index 38, so it must hold no line break.
            SettingsFile.WriteLine(mDataPort)
            SettingsFile.WriteLine(DrumSpeedValue)
            ' Index 40. An empty rule list writes an empty line here, which ReadFile drops when it
            ' trims the end of the file.
            SettingsFile.WriteLine(RulesToString(Rules))
            ' Disposing flushes the writer. A write error still reaches the caller after the file
            ' is closed.
            SettingsFile.Dispose()
        Catch ex As Exception
            ' Closes the file before passing the error on unchanged.
            SettingsFile.Dispose()
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Resets most fields and saves at once, so mSettingsFile must already be set. Rules,
    ''' mGraphLineSize, TempControl, TempDelay, ShowConnectDialog, UseGasFanControl, GasValue and
    ''' FanValue are not reset and are saved as they stand.
    ''' </summary>
    Public Sub SetAlltoDefault()
        mShowbean = 1
        mShowDrum = 1
        mShowExht = 1
        mShowFlue = 1
        MaxBT = 270
        MaxDT = 270
        MaxET = 270
        MaxFT = 270
        ' Uses DefLoadTemp (265), not the 270 that the field starts with.
        mLoadTemp = DefLoadTemp
        mWindowX = 10
        mWindowY = 10
        mWindowSizeX = 907
        mWindowSizeY = 516
        mWindowState = 0
        mGraphViewType = 0
        mCupProperties = ""
        ' Every row defaults to off with Min 1, Max 2, Gas 0 and Fan 0.
        Use1 = 0
        Min1 = 1
        Max1 = 2
        Gas1 = 0
        Fan1 = 0
        Use2 = 0
        Min2 = 1
        Max2 = 2
        Gas2 = 0
        Fan2 = 0
        Use3 = 0
        Min3 = 1
        Max3 = 2
        Gas3 = 0
        Fan3 = 0
        Use4 = 0
        Min4 = 1
        Max4 = 2
        Gas4 = 0
        Fan4 = 0
        Use5 = 0
        Min5 = 1
        Max5 = 2
        Gas5 = 0
        Fan5 = 0
        Use6 = 0
        Min6 = 1
        Max6 = 2
        Gas6 = 0
        Fan6 = 0
        Use7 = 0
        Min7 = 1
        Max7 = 2
        Gas7 = 0
        Fan7 = 0
        Use8 = 0
        Min8 = 1
        Max8 = 2
        Gas8 = 0
        Fan8 = 0
        Use9 = 0
        Min9 = 1
        Max9 = 2
        Gas9 = 0
        Fan9 = 0
        Use10 = 0
        Min10 = 1
        Max10 = 2
        Gas10 = 0
        Fan10 = 0
        ' UpdateSettings below would set FirstRun to 0 anyway.
        FirstRun = 0
        RoasterType = 0
        GraphMinTime = 25
        RoRSensitivity = 1
        GraphY = 400

        GraphRoRYPos = 40
        GraphRoRYNeg = 40
        mUseDelta = 0
        TempUnit = 0
        mDataPort = ""
        ' 100 here, whereas SetGasFanControl uses 70 when its argument is omitted and a file
        ' without index 39 yields 0.
        DrumSpeedValue = 100
        UpdateSettings()
    End Sub

    ''' <summary>
    ''' Updates memory only; UpdateSettings must be called to persist. Omitting DrumSpeed sets 70
    ''' and replaces the current drum speed.
    ''' </summary>
    Public Sub SetGasFanControl(ByVal UseVal As Boolean, ByVal ValueGas As Int32, ByVal ValueFan As Int32, Optional ByVal DrumSpeed As Int32 = 70)
        UseGasFanControl = 0
        If UseVal = True Then
            UseGasFanControl = 1
        End If
        GasValue = ValueGas
        FanValue = ValueFan
        DrumSpeedValue = DrumSpeed
    End Sub

    ''' <summary>
    ''' Rebuilds Rules from a ListView whose columns 0-6 hold the enabled flag, from and to
    ''' temperatures, gas, fan, drum speed and instance count; it does not save. Rules is cleared
    ''' first, so an empty list view leaves no rules, and a conversion error part way through raises
    ''' with only the earlier rows added.
    ''' </summary>
    Public Sub ListviewToRules(ByVal lstRules As ListView, ByVal TempUnit As Integer)
        Dim ss As String
        Dim ii As Integer
        Dim rule As CFunctions.Rule

        Rules.Clear()
        If lstRules.Items.Count = 0 Then Exit Sub
        ss = ""
        For ii = 0 To lstRules.Items.Count - 1

            ' Column 0 must hold integer text such as 0 or 1 for the CInt below.
            If lstRules.Items(ii).Text = "" Then
                ss = ""
            Else
                ss = lstRules.Items(ii).Text
            End If

            rule = New CFunctions.Rule
            With rule
                .isEnabled = CInt(ss)

                ' The TempUnit parameter, not the field, chooses the scale. Both temperature
                ' columns lose their last two characters. Unit 1 treats the number as Fahrenheit,
                ' so 392 becomes 200. Any other unit than 0 or 1 leaves FromTemp and ToTemp as the
                ' new Rule sets them.
                Select Case TempUnit
                    Case 0
                        .FromTemp = CInt(lstRules.Items(ii).SubItems(1).Text.Substring(0, lstRules.Items(ii).SubItems(1).Text.Length - 2))
                        .ToTemp = CInt(lstRules.Items(ii).SubItems(2).Text.Substring(0, lstRules.Items(ii).SubItems(2).Text.Length - 2))
                    Case 1
                        .FromTemp = CInt(FahrenheitToCelsius(CInt(lstRules.Items(ii).SubItems(1).Text.Substring(0, lstRules.Items(ii).SubItems(1).Text.Length - 2)), 2))
                        .ToTemp = CInt(FahrenheitToCelsius(CInt(lstRules.Items(ii).SubItems(2).Text.Substring(0, lstRules.Items(ii).SubItems(2).Text.Length - 2)), 2))
                End Select

                ' Gas, fan and drum speed each drop one trailing character, while the instance
                ' count in column 6 is converted whole.
                .Gas = CInt(lstRules.Items(ii).SubItems(3).Text.Substring(0, lstRules.Items(ii).SubItems(3).Text.Length - 1))
                .Fan = CInt(lstRules.Items(ii).SubItems(4).Text.Substring(0, lstRules.Items(ii).SubItems(4).Text.Length - 1))
                .DrumSpeed = CInt(lstRules.Items(ii).SubItems(5).Text.Substring(0, lstRules.Items(ii).SubItems(5).Text.Length - 1))
                .Instances = CInt(lstRules.Items(ii).SubItems(6).Text)
            End With

            Rules.Add(rule)

        Next
    End Sub

    ''' <summary>
    ''' Writes the seven values of each rule, each followed by a comma. One rule
    ''' 1,150,200,50,60,70,3 becomes "1,150,200,50,60,70,3,", which ReadFile splits back into eight
    ''' tokens, the last one empty. An empty list gives an empty string.
    ''' </summary>
    Public Function RulesToString(ByVal RuleCol As List(Of CFunctions.Rule)) As String
        Dim rStr As String
        If RuleCol.Count = 0 Then
            Return ""
        End If
        rStr = ""
        For i = 0 To RuleCol.Count - 1
            rStr &= CStr(RuleCol(i).isEnabled) & ","
            rStr &= CStr(RuleCol(i).FromTemp) & ","
            rStr &= CStr(RuleCol(i).ToTemp) & ","
            rStr &= CStr(RuleCol(i).Gas) & ","
            rStr &= CStr(RuleCol(i).Fan) & ","
            rStr &= CStr(RuleCol(i).DrumSpeed) & ","
            rStr &= CStr(RuleCol(i).Instances) & ","
        Next
        Return rStr
    End Function

    ''' <summary>
    ''' Converts Fahrenheit to Celsius and rounds to Decimals places, e.g. 213 gives 100.56. The caller's
    ''' CInt then rounds that to 101, and halves go to the even number.
    ''' </summary>
    Private Function FahrenheitToCelsius(ByVal Fahrenheit As Double, Optional ByVal Decimals As Integer = 2) As Double
        Return Math.Round(((Fahrenheit - 32) / 1.8), Decimals)
    End Function

End Class
