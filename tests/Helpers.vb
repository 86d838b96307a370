Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' The programs keep their state in modules and share the test domain's config file.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Helpers
    ''' <summary>Writes content to a file of that name in a new temporary folder.</summary>
    Function NewFile(ByVal name As String, ByVal content As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Dim file As String = Path.Combine(folder, name)
        IO.File.WriteAllText(file, content)
        Return file
    End Function

    ''' <summary>Runs a start and closes the system-modal message box that an error path waits on.</summary>
    Function Run(ByVal start As Func(Of Integer)) As Integer
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                           box.Close()
                                       Next
                                   End Sub
            timer.Start()
            Return start()
        End Using
    End Function

    ''' <summary>
    ''' Gives loadConfig, which reads the config of the test domain, these renameAttribute entries,
    ''' inside appSettings as an older config file holds them.
    ''' </summary>
    Sub WriteRenameConfig(ByVal entries As String)
        File.WriteAllText(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile,
                          "<configuration><appSettings><appConfig><renameAttribute>" & entries &
                          "</renameAttribute></appConfig></appSettings></configuration>")
    End Sub

    ''' <summary>Asserts that a failed run gave 1 and renamed the file to file &amp; suffix.</summary>
    Sub AssertFailed(ByVal result As Integer, ByVal file As String, ByVal suffix As String)
        Assert.Equal(1, result)
        Assert.False(IO.File.Exists(file))
        Assert.True(IO.File.Exists(file & suffix))
    End Sub
End Module
