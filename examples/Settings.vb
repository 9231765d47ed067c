''' <summary>
''' Creates a settings file, changes some values, a preset and a rule, saves, loads it into a new
''' CSettings and prints what came back.
''' </summary>
Module Settings
    Sub Run(args As String())
        Dim path = If(args.Length > 0, args(0), "run/settings.txt")
        ' Removing an earlier file keeps values from a previous run out of this one.
        If File.Exists(path) Then File.Delete(path)
        Dim saved As New CSet.CSettings With {.SettingsFile = path}
        Console.WriteLine("created {0} with defaults: max bean temp {1}", path, saved.MaxBeanTemp)
        saved.DataPort = "COM3"
        saved.TemperatureUnit = 1
        ' The preset 5 line below reads back Use5, Min5, Max5, Gas5 and Fan5.
        saved.TempControls(CSet.CSettings.RoastUnits.Chk5, True, 180, 210, 60, 40)
        saved.SetGasFanControl(True, 55, 45)
        saved.Rules.Add(New CDat.CFunctions.Rule With {.isEnabled = 1, .FromTemp = 150, .ToTemp = 180, .Gas = 50, .Fan = 60, .DrumSpeed = 70, .Instances = 1})
        saved.SetMaxTemps(250, 240, 230, 220, 200)

        ' This is a second instance on the same path, with no save call in between, so what it
        ' prints depends on the setters above having written the file.
        Dim loaded As New CSet.CSettings With {.SettingsFile = path}
        Console.WriteLine("max temps: {0} {1} {2} {3}, load {4}", loaded.MaxBeanTemp, loaded.MaxDrumTemp, loaded.MaxExhtTemp, loaded.MaxFlueTemp, loaded.LoadTemp)
        Console.WriteLine("port {0}, unit {1}, gas/fan control {2}: gas {3} fan {4} drum {5}", loaded.DataPort, loaded.TemperatureUnit, loaded.UseGasFanControl, loaded.GasValue, loaded.FanValue, loaded.DrumSpeedValue)
        Console.WriteLine("preset 5: use {0}, {1}-{2}, gas {3}, fan {4}", loaded.Use5, loaded.Min5, loaded.Max5, loaded.Gas5, loaded.Fan5)
        Console.WriteLine("rules: {0}", loaded.RulesToString(loaded.Rules))
    End Sub
End Module
