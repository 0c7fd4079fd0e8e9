' Stand-in for the Windows API Code Pack's common file dialogs, which NuGet does not serve here.
' It holds only the members that ElneZa calls and hands the work on to the dialogs of .NET
' Framework: WPF's OpenFileDialog for files and Windows Forms' FolderBrowserDialog for folders.
Imports System.Collections.ObjectModel

Namespace Microsoft.WindowsAPICodePack.Dialogs

    Public Enum CommonFileDialogResult
        Ok = 1
        Cancel = 2
    End Enum

    Public Class CommonFileDialogFilter
        Public Property DisplayName As String
        ''' <summary>Extensions without their dot, e.g. "mp4".</summary>
        Public ReadOnly Property Extensions As New Collection(Of String)
    End Class

    Public Class CommonOpenFileDialog
        Implements IDisposable

        Public Property InitialDirectory As String
        ''' <summary>Neither dialog handed on to offers this, so it only keeps the caller's wish.</summary>
        Public Property ShowHiddenItems As Boolean
        Public Property Title As String
        Public Property IsFolderPicker As Boolean
        Public Property Multiselect As Boolean
        Public ReadOnly Property Filters As New Collection(Of CommonFileDialogFilter)
        ''' <summary>What the user chose in the last confirmed dialog.</summary>
        Public ReadOnly Property FileNames As New List(Of String)

        Public ReadOnly Property FileName As String
            Get
                Return FileNames.FirstOrDefault()
            End Get
        End Property

        Public Function ShowDialog() As CommonFileDialogResult
            FileNames.Clear()
            If IsFolderPicker Then
                Using picker As New System.Windows.Forms.FolderBrowserDialog With {.Description = Title, .SelectedPath = InitialDirectory}
                    If picker.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return CommonFileDialogResult.Cancel
                    FileNames.Add(picker.SelectedPath)
                End Using
            Else
                ' Each filter becomes its name and its extensions, e.g. "動画|*.mp4;*.wmv".
                Dim picker As New Microsoft.Win32.OpenFileDialog With {
                    .Title = Title, .InitialDirectory = InitialDirectory, .Multiselect = Multiselect,
                    .Filter = String.Join("|", Filters.Select(Function(filter) filter.DisplayName & "|" & String.Join(";", filter.Extensions.Select(Function(extension) "*." & extension))))}
                If Not picker.ShowDialog().GetValueOrDefault() Then Return CommonFileDialogResult.Cancel
                FileNames.AddRange(picker.FileNames)
            End If
            Return CommonFileDialogResult.Ok
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
