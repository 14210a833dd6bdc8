Imports System.IO
Imports System.Runtime.InteropServices
Imports Xunit

Namespace NDI
    Public Class FinderTests

        ''' <summary>
        ''' The stand-in reads its list file's name with getenv, which does not see
        ''' Environment.SetEnvironmentVariable on Linux.
        ''' </summary>
        <DllImport("libc")> Private Shared Function setenv(name As String, value As String, overwrite As Integer) As Integer
        End Function

        ''' <summary>
        ''' The stand-in's network: one NDI name a line. The file is replaced whole, so the
        ''' library never reads half of it.
        ''' </summary>
        Private Shared Sub WriteSources(listFile As String, ParamArray names As String())
            File.WriteAllLines(listFile & ".new", names)
            File.Move(listFile & ".new", listFile, True)
        End Sub

        ''' <summary>
        ''' The finder changes Sources on another thread, so each poll reads a copy.
        ''' </summary>
        Private Shared Function WaitForNames(finder As Finder, ParamArray names As String()) As Source()
            Dim watch = Stopwatch.StartNew()
            Do
                Dim found = finder.Sources.ToArray()
                If found.Select(Function(s) s.Name).OrderBy(Function(n) n).SequenceEqual(names.OrderBy(Function(n) n)) Then Return found
                Threading.Thread.Sleep(20)
            Loop While watch.ElapsedMilliseconds < 10000
            Return finder.Sources.ToArray()
        End Function

        <Fact>
        Public Sub FinderListsTheSourcesAndFollowsTheirChanges()
            Dim listFile = Path.Combine(Path.GetTempPath(), "ndimon-sources-" & Guid.NewGuid().ToString("N") & ".txt")
            WriteSources(listFile, "STUDIO-PC (Camera 1)", "BIROU (Cameră Ştefan)")
            setenv("NDI_STUB_SOURCES", listFile, 1)
            Try
                Assert.True(Common.NDIlib_initialize())
                Using finder As New Finder(True, Nothing, Nothing)
                    Dim found = WaitForNames(finder, "STUDIO-PC (Camera 1)", "BIROU (Cameră Ştefan)")
                    Dim camera = found.Single(Function(s) s.Name = "STUDIO-PC (Camera 1)")
                    Assert.Equal("Camera 1", camera.SourceName)
                    Assert.Equal("ndi://STUDIO-PC/Camera+1", camera.Uri)
                    Dim romanian = found.Single(Function(s) s.Name = "BIROU (Cameră Ştefan)")
                    Assert.Equal("Cameră Ştefan", romanian.SourceName)
                    Assert.Equal("ndi://BIROU/Camer%C4%83+%C5%9Etefan", romanian.Uri)

                    WriteSources(listFile, "REGIE (Camera 2)", "STUDIO-PC (Camera 1)")
                    found = WaitForNames(finder, "STUDIO-PC (Camera 1)", "REGIE (Camera 2)")
                    Assert.Equal(2, found.Length)
                    Assert.Same(camera, found.Single(Function(s) s.Name = "STUDIO-PC (Camera 1)"))
                End Using
            Finally
                File.Delete(listFile)
            End Try
        End Sub

        <Fact>
        Public Sub SourceSplitsTheNdiNameAndEscapesTheSourcePart()
            ' Brackets inside the source part belong to it: the first "(" and the last ")" count.
            Dim nested As New Source("PC (Cam (2))")
            Assert.Equal("Cam (2)", nested.SourceName)
            Assert.Equal("ndi://PC/Cam+(2)", nested.Uri)
            Assert.Equal("PC (Cam (2))", nested.ToString)

            ' "+", "/" and "&" would change the address if they stayed as they are.
            Assert.Equal("ndi://PC/a%2Bb%2Fc+%26+d", New Source("PC (a+b/c & d)").Uri)

            ' Without brackets the whole name is the machine.
            Dim bare As New Source("PC")
            Assert.Equal("", bare.SourceName)
            Assert.Equal("ndi://PC/", bare.Uri)
        End Sub

    End Class
End Namespace
