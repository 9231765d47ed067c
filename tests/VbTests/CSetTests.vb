Imports CSet
Imports CDat

Public Class CSetTests
    ''' <summary>
    ''' Each test gets its own path to a file that does not exist yet, because xUnit builds a new
    ''' instance of the class for every test, so no two tests share a settings file.
    ''' </summary>
    Private ReadOnly Path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")

    ''' <summary>
    ''' Assigning SettingsFile loads the file, or writes defaults when the file is missing or
    ''' unreadable, so a fresh object built here shows only what was actually saved.
    ''' </summary>
    Private Function Reload() As CSettings
        Return New CSettings With {.SettingsFile = Path}
    End Function

    <Fact>
    Public Sub EveryFieldComesBackThroughTheFile()
        Dim s = Reload()
        ' A new file has 41 lines, and the indexes checked below (13, 16, 25, 30, 36 to 40) are
        ' positions in that layout.
        Assert.Equal(41, File.ReadAllLines(Path).Length)
        ' This test never calls UpdateSettings, so the reload only passes if these setters and the
        ' Set calls write the file themselves.
        s.WindowX = 11 : s.WindowY = 12 : s.WindowSizeX = 800 : s.WindowSizeY = 600 : s.WindowState = 2
        s.GraphViewType = 1 : s.GraphLineSize = 3 : s.TempControl = 3 : s.TempDelay = 4 : s.ShowConnectDialog = 0
        s.RoasterType = 2 : s.GraphMinTime = 30 : s.RoRSensitivity = 5 : s.GraphY = 450
        s.GraphRoRYPos = 20 : s.GraphRoRYNeg = 10 : s.UseDelta = 1 : s.TemperatureUnit = 2 : s.DataPort = "COM7"
        s.SetGasFanControl(True, 40, 60)
        For i = 0 To 9
            ' Casting i to RoastUnits addresses ten units, and i Mod 2 = 0 enables only the even
            ' ones: unit 3 gives Use4 = 0, 103, 203, 13, 23, and unit 9 gives Use10 = 0, 109, 209,
            ' 19, 29.
            s.TempControls(CType(i, CSettings.RoastUnits), i Mod 2 = 0, 100 + i, 200 + i, 10 + i, 20 + i)
        Next
        s.CupProperties = "bright acidity"
        s.SetMaxTemps(250, 240, 230, 220, 200)

        Dim r = Reload()
        Assert.Equal({250, 240, 230, 220, 200}, {r.MaxBeanTemp, r.MaxDrumTemp, r.MaxExhtTemp, r.MaxFlueTemp, r.LoadTemp})
        Assert.Equal({11, 12, 800, 600, 2, 1, 3}, {r.WindowX, r.WindowY, r.WindowSizeX, r.WindowSizeY, r.WindowState, r.GraphViewType, r.GraphLineSize})
        Assert.Equal({3, 4, 0, 0, 1, 2}, {r.TempControl, r.TempDelay, r.FirstRun, r.ShowConnectDialog, r.UseGasFanControl, r.RoasterType})
        Assert.Equal({40, 60, 70}, {r.GasValue, r.FanValue, r.DrumSpeedValue})
        Assert.Equal({30, 5, 450, 20, 10, 1, 2}, {r.GraphMinTime, r.RoRSensitivity, r.GraphY, r.GraphRoRYPos, r.GraphRoRYNeg, r.UseDelta, r.TemperatureUnit})
        Assert.Equal("COM7", r.DataPort)
        Assert.Equal("bright acidity", r.CupProperties)
        Assert.Equal({1, 100, 200, 10, 20}, {r.Use1, r.Min1, r.Max1, r.Gas1, r.Fan1})
        Assert.Equal({0, 103, 203, 13, 23}, {r.Use4, r.Min4, r.Max4, r.Gas4, r.Fan4})
        Assert.Equal({1, 104, 204, 14, 24}, {r.Use5, r.Min5, r.Max5, r.Gas5, r.Fan5})
        Assert.Equal({0, 109, 209, 19, 29}, {r.Use10, r.Min10, r.Max10, r.Gas10, r.Fan10})

        Dim lines = File.ReadAllLines(Path)
        Assert.Equal("1,100,200,10,20", lines(13))
        Assert.Equal("0,103,203,13,23", lines(16))
        Assert.Equal("1,104,204,14,24", lines(25))
        Assert.Equal("0,109,209,19,29", lines(30))
        ' The last five lines hold UseDelta, TemperatureUnit, DataPort, 70 and an empty rules
        ' line, and index 40 is the final line of the 41.
        Assert.Equal({"1", "2", "COM7", "70", ""}, lines.Skip(36).Take(5))
    End Sub

    <Fact>
    Public Sub RulesComeBackThroughTheFile()
        Dim s = Reload()
        s.Rules.Add(New CFunctions.Rule With {.isEnabled = 1, .FromTemp = 150, .ToTemp = 180, .Gas = 50, .Fan = 60, .DrumSpeed = 70, .Instances = 1})
        s.Rules.Add(New CFunctions.Rule With {.isEnabled = 0, .FromTemp = 190, .ToTemp = 210, .Gas = 20, .Fan = 90, .DrumSpeed = 65, .Instances = 3})
        s.UpdateSettings()
        Assert.Equal("1,150,180,50,60,70,1,0,190,210,20,90,65,3,", File.ReadAllLines(Path)(40))

        Dim r = Reload()
        ' Comparing the serialized strings checks every field of every rule without depending on
        ' how Rule defines equality.
        Assert.Equal(s.RulesToString(s.Rules), r.RulesToString(r.Rules))
        Assert.Equal(2, r.Rules.Count)
    End Sub

    <Fact>
    Public Sub RefreshDropsUnsavedValuesAndSetAllToDefaultResets()
        Dim s = Reload()
        s.WindowX = 55
        s.UpdateSettings()
        s.WindowX = 99
        ' Refresh rereads the file, so the unsaved 99 is dropped in favour of the 55 that
        ' UpdateSettings wrote.
        s.Refresh()
        Assert.Equal(55, s.WindowX)
        s.SetMaxTemps(250, 240, 230, 220, 200)
        ' SetAlltoDefault must write to the file, because the reload after it sees 270, 265, 10
        ' and 100 in place of the values set earlier.
        s.SetAlltoDefault()
        Dim r = Reload()
        Assert.Equal({270, 265, 10, 100}, {r.MaxBeanTemp, r.LoadTemp, r.WindowX, r.DrumSpeedValue})
    End Sub

    <Fact>
    Public Sub AnUnreadableFileIsResetToDefaultsAndRewritten()
        File.WriteAllText(Path, "not a settings file")
        Dim s = Reload()
        Assert.Equal(270, s.MaxBeanTemp)
        Assert.Equal(265, s.LoadTemp)
        Assert.Equal("270", File.ReadAllLines(Path)(0))
    End Sub

    <Theory>
    <InlineData(0, "200°C", "220°C")>
    <InlineData(1, "392°F", "428°F")>
    Public Sub ListviewRowsBecomeRulesInCelsius(unit As Integer, fromText As String, toText As String)
        Dim list As New ListView()
        list.Items.Add(New ListViewItem({"1", fromText, toText, "50%", "60%", "70%", "2"}))
        Dim s = Reload()
        ' With unit 1 the Fahrenheit text is converted, for example (392 − 32) × 5 / 9 = 200 and
        ' 428 gives 220, and the degree and percent suffixes are dropped.
        s.ListviewToRules(list, unit)
        Assert.Equal("1,200,220,50,60,70,2,", s.RulesToString(s.Rules))
    End Sub
End Class
