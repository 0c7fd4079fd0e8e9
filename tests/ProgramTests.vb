''' <summary>
''' WPF does not run here, so these read what the built program carries: the resources and files
''' that MainWindow's Window_Loaded and MakeFilter use.
''' </summary>
Public Class ProgramTests

    Private Shared ReadOnly Program As Assembly = Assembly.LoadFrom(
        GetType(ProgramTests).Assembly.GetCustomAttributes(Of AssemblyMetadataAttribute).First(Function(x) x.Key = "Program").Value)

    <Fact>
    Public Sub ReceptiveFormatParsesAsMakeFilterReadsIt()
        Dim text As String = New ResourceManager("ElneZa.Resources", Program).GetString("ReceptiveFormat")

        ' As MakeFilter: Format elements under the Media root, each Type a filter of trimmed,
        ' lowercased Extension values.
        Dim formats = XDocument.Parse(text).Elements("Media").Elements.Where(Function(x) x.Name = "Format").ToList()
        Assert.Equal({"動画", "音声"}, formats.Select(Function(x) x.Attribute("Type").Value.Trim()))
        Dim extensions = formats.SelectMany(Function(format) format.Elements.Where(Function(x) x.Name = "Extension").
                                                Select(Function(x) x.Value.Trim.ToLower)).ToList()
        Assert.Contains("mp4", extensions)
        Assert.Contains("mp3", extensions)
        ' PureFilter joins them as ".mp4 .m4v ": each must be a bare, distinct extension.
        Assert.All(extensions, Sub(x) Assert.Matches("^[a-z0-9]+$", x))
        Assert.Equal(extensions.Count, extensions.Distinct().Count())
    End Sub

    <Fact>
    Public Sub AboutPanelFindsReadmeAndDescription()
        ' Window_Loaded links readme.txt in the program's folder and binds the assembly's Description.
        Assert.True(File.Exists(Path.Combine(Path.GetDirectoryName(Program.Location), "readme.txt")))
        Assert.False(String.IsNullOrWhiteSpace(Program.GetCustomAttribute(Of AssemblyDescriptionAttribute)().Description))
    End Sub

End Class
