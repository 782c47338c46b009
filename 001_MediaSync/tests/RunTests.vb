''' <summary>
''' Runs these tests with xunit's console runner inside this process and with no app domain, so that
''' this program is the entry assembly: Mono's settings provider reads the entry assembly's config,
''' MediaSync.Tests.exe.config, made from stubs/MediaSync.exe.config.
''' </summary>
Module RunTests
    Function Main(args As String()) As Integer
        Return Xunit.ConsoleClient.Program.Main({GetType(RunTests).Assembly.Location, "-noappdomain"}.Concat(args).ToArray())
    End Function
End Module
