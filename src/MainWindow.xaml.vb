' A WPF media player window that lists the media files of one folder, plays the selected ones in
' list order, and handles seeking, speed, volume, full screen and command-line options. At
' startup, MakeFilter builds extension filters from an XML resource, then OpenDirectory reads the
' command-line arguments, sets MediaDirectory and fills MediaList with file names filtered by
' attribute and extension. Playback goes through MediaPlay, MediaPause and MediaStop, and the
' Flasher timer runs only while playing, so command CanExecute handlers read Flasher.IsEnabled as
' "playing" and ViewScreen.Source as "media loaded". SetMedia turns a list name into a path under
' MediaDirectory and records it in MediaName, which MediaMove uses to find the next or previous
' selected item.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows.Threading
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.Xml.Linq

Public Class MainWindow

    'フィルタパック
    Private FilterPack As New List(Of CommonFileDialogFilter)
    ''' <summary>
    ''' Holds every known extension with a leading dot, each followed by ExtensionsSeparator (for
    ''' example ".mp4 .avi "). MakeFilter builds it and OpenDirectory reads it; it is Nothing until
    ''' MakeFilter has run.
    ''' </summary>
    Private PureFilter As String

    '拡張子区切り
    Private Const ExtensionsSeparator As String = " "

    '表示順
    Private SortOrder As Integer = 1

    '通知切り替え用
    Private WithEvents Flasher As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 0, 15)}

#Region "依存プロパティ"
    ''' <summary>
    ''' The folder whose files fill MediaList. SetMedia combines it with a list entry to get a full
    ''' path, so list entries only make sense relative to this value.
    ''' </summary>
    Public Property MediaDirectory As String
        Get
            Return GetValue(MediaDirectoryProperty)
        End Get
        Set(value As String)
            SetValue(MediaDirectoryProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Registered with a default of Nothing; OpenDirectory fails into its error message if it is
    ''' used before a folder is set.
    ''' </summary>
    Public Shared ReadOnly MediaDirectoryProperty As DependencyProperty = DependencyProperty.Register("MediaDirectory", GetType(String), GetType(MainWindow), New PropertyMetadata(Nothing))
    ''' <summary>
    ''' The file name, not the path, of the media loaded into ViewScreen. MediaMove uses it to find
    ''' the current position in MediaList, and MediaStop clears it to Nothing.
    ''' </summary>
    Public Property MediaName As String
        Get
            Return GetValue(MediaNameProperty)
        End Get
        Set(value As String)
            SetValue(MediaNameProperty, value)
        End Set
    End Property
    Public Shared ReadOnly MediaNameProperty As DependencyProperty = DependencyProperty.Register("MediaName", GetType(String), GetType(MainWindow), New PropertyMetadata(Nothing))
#End Region


#Region "ウィンドウイベント"
    '読み込み終了イベント
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)

        '■ ヘルプファイルパス指定
        'パッケージ情報を登録
        AboutPanel.DataContext = My.Application.Info
        'リンク設定
        Reference.NavigateUri = New Uri(Path.Combine(My.Application.Info.DirectoryPath, "readme.txt"))
        'プロセス/システム情報設定
        Architecture.ToolTip = $"System : {If(Environment.Is64BitOperatingSystem, "x64", "x86")}{Environment.NewLine}Process : {If(Environment.Is64BitProcess, "x64", "x86")}"

        '■ フィルターパックを作成
        MakeFilter()

        '■ 開く
        OpenDirectory(Environment.GetCommandLineArgs())

    End Sub

    '終了時イベント
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)

        '変換を終了
        MediaStop()

    End Sub

    '最小化時
    Private Sub Window_StateChanged(sender As Object, e As EventArgs)

        'ウィンドウ状態の変化イベント
        Select Case WindowState
            ' Minimizing pauses playback through MediaPause, which also stops Flasher, so position
            ' updates stop while hidden.
            Case WindowState.Minimized

                '再生中なら停止させる
                MediaPause()

        End Select

    End Sub
#End Region


#Region "メディアイベント"
    '読み込み完了イベント
    Private Sub ViewScreen_MediaOpened(sender As Object, e As RoutedEventArgs)

        'ビデオの長さを格納する変数
        Dim total As Duration = ViewScreen.NaturalDuration

        'タイムスパンがある場合
        If total.HasTimeSpan Then

            'UI更新
            TotalTime.Text = ViewScreen.NaturalDuration.TimeSpan.ToString("hh\:mm\:ss")
            ' The tooltip shows the full Duration text, including fractional seconds, while the
            ' label is cut to hh:mm:ss.
            TotalTime.ToolTip = total.ToString
            ' Both bars work in seconds, so SecondToTimeSpan can turn their values straight back
            ' into positions.
            PositionBar.Maximum = total.TimeSpan.TotalSeconds
            ' If the seek bar was not already at 0, resetting it raises SeekBar_ValueChanged,
            ' which moves the SubScreen preview to the start.
            SeekBar.Value = 0
            SeekBar.Maximum = PositionBar.Maximum
            SeekBar.IsEnabled = True

        Else

            'UI更新
            TotalTime.Text = "--:--:--"
            ' With no known length (for example a stream), seeking is disabled and the bar is
            ' zeroed.
            PositionBar.Value = 0
            SeekBar.IsEnabled = False

        End If

    End Sub

    '終了時イベント
    Private Sub ViewScreen_MediaEnded(sender As Object, e As RoutedEventArgs)

        '次のメディアに進む
        MediaMove()

    End Sub

    'インターバルイベント
    Private Sub Flasher_Tick(sender As Object, e As EventArgs) Handles Flasher.Tick

        'ポジションバーを更新
        PositionBar_Refresh()

    End Sub

    '値が変更したらそれぞれを更新
    Private Sub SeekBar_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))

        ' The bar value is in seconds with a fraction. For example, 65.25 becomes 00:01:05.250,
        ' and the label shows 00:01:05.
        Seek.Text = SecondToTimeSpan(SeekBar.Value).ToString("hh\:mm\:ss")
        ' Only SubScreen follows the bar while it moves. The main player is repositioned on
        ' mouse-up.
        SubScreen.Position = SecondToTimeSpan(SeekBar.Value)

    End Sub
#End Region


#Region "コンスタントイベント"
    'シーク
    Private Sub SeekBar_PreviewMouseUp(sender As Object, e As Input.MouseButtonEventArgs)

        ' Seeking ViewScreen only on release avoids repositioning the main player for every small
        ' drag step.
        ViewScreen.Position = SecondToTimeSpan(SeekBar.Value)

        ' Marking the event handled stops the mouse-up from being routed further.
        e.Handled = True

    End Sub

    '幅処理
    Private Sub Thumb_DragDelta(sender As Object, e As Primitives.DragDeltaEventArgs)

        ' ListWidth is a GridLength in pixels; each drag step adds the horizontal change to the
        ' current width.
        With ListWidth

            Dim value As Double = .Width.Value + e.HorizontalChange

            ' Clamps the result between the column's limits. For example, with MaxWidth 400, a
            ' width of 390 dragged by +30 gives 420, which is set to 400.
            value = Math.Max(.MinWidth, Math.Min(.MaxWidth, value))

            .Width = New GridLength(value)

        End With

    End Sub

    '更新ボタン
    Private Sub RefreshMediaList_Click(sender As Object, e As RoutedEventArgs)

        ' Reloads the current MediaDirectory. Because OpenDirectory stops playback and rebuilds
        ' the list, the current selection is lost.
        OpenDirectory()

    End Sub

    'エクスプローラー表示
    Private Sub OpenExplorer_Click(sender As Object, e As RoutedEventArgs)

        ' Pauses first so playback does not carry on behind Explorer.
        MediaPause()
        If Directory.Exists(MediaDirectory) Then
            Try
                If ViewScreen.Source Is Nothing Then
                    ' With nothing loaded, opens the folder itself. Otherwise Explorer's /select
                    ' option highlights the current file, and the quotes keep paths with spaces
                    ' together.
                    Process.Start(MediaDirectory)
                Else
                    Process.Start("EXPLORER.EXE", $"/select,""{ViewScreen.Source.LocalPath}""")
                End If
            Catch ex As Exception
                MessageBox.Show($"エクスプローラを開けませんでした。{Environment.NewLine}{Environment.NewLine}{ex.Message}", Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

    End Sub

    '複数選択チェックイベント
    Private Sub SelectionMode_SubmenuOpened(sender As Object, e As RoutedEventArgs)

        ' The check marks are recomputed from the list's real SelectionMode each time the submenu
        ' opens.
        MultipleMode.IsChecked = MediaList.SelectionMode = SelectionMode.Multiple
        ExtendedMode.IsChecked = MediaList.SelectionMode = SelectionMode.Extended

    End Sub
    Private Sub SelectionMode_Click(sender As Object, e As RoutedEventArgs)

        ' Any source other than MultipleMode selects Extended mode.
        MediaList.SelectionMode = If(e.Source Is MultipleMode, SelectionMode.Multiple, SelectionMode.Extended)

    End Sub

    'バージョン情報イベント
    Private Sub About_Click(sender As Object, e As RoutedEventArgs)

        '表示非表示を切り替える
        With AboutPanel : .Visibility = If(.Visibility = Visibility.Visible, Visibility.Collapsed, Visibility.Visible) : End With

    End Sub

    'ヘルプファイル表示イベント
    Private Sub Reference_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs)

        Try
            ' Opens the readme link with the system's default handler. Handled is only set when
            ' that succeeds.
            Process.Start(e.Uri.AbsoluteUri)
            e.Handled = True
        Catch ex As Exception
            MessageBox.Show("リンクされた資料の表示に失敗しました。" & Environment.NewLine & ex.Message, My.Application.Info.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub
#End Region


#Region "コマンドイベント"

#Region "Open"
    ''' <summary>
    ''' The parameter chooses a folder picker ("directory") or a multi-file picker ("file"). Either
    ''' choice reloads the list through OpenDirectory, and any other value only creates and disposes
    ''' the dialog.
    ''' </summary>
    Private Sub Open_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        '一時停止
        MediaPause()

        '■ ファイル選択ダイアログを表示
        Using DialogBox As New CommonOpenFileDialog With {.InitialDirectory = MediaDirectory, .ShowHiddenItems = PeekMode.IsChecked}

            ' The command parameter must be a String or Nothing for this cast.
            Select Case DirectCast(e.Parameter, String)
                Case "directory"

                    'フォルダをチョイス
                    DialogBox.Title = "フォルダを開く"
                    ' In folder-picker mode FileName is the chosen folder, and OpenDirectory
                    ' treats an existing folder as the media folder.
                    DialogBox.IsFolderPicker = True

                    'ダイアログを表示して返答がOKなら
                    If DialogBox.ShowDialog = CommonFileDialogResult.Ok Then
                        'そのフォルダにする
                        OpenDirectory(DialogBox.FileName)
                    End If

                Case "file"

                    'ファイルをチョイス
                    DialogBox.Title = "ファイルを開く"
                    ' OpenDirectory loads the folder of the first chosen file and selects every
                    ' chosen file by name.
                    DialogBox.Multiselect = True
                    ' FilterPack lists the all-formats filter first, so it is the dialog's first
                    ' filter choice.
                    For Each filterItem In FilterPack
                        DialogBox.Filters.Add(filterItem)
                    Next
                    'ダイアログを表示して返答がOKなら
                    If DialogBox.ShowDialog = CommonFileDialogResult.Ok Then
                        'このフォルダのファイルにする
                        OpenDirectory(DialogBox.FileNames.ToArray)
                    End If

            End Select

        End Using

    End Sub
    Private Sub Open_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        '常に実行可
        e.CanExecute = True

    End Sub
#End Region

#Region "Play"
    Private Sub Play_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        ' With nothing loaded, MediaPlay loads the first selected item before playing.
        MediaPlay()

    End Sub
    ''' <summary>
    ''' Play is enabled only when an item is selected and Flasher is stopped; the timer's running
    ''' state serves as the "is playing" flag.
    ''' </summary>
    Private Sub Play_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        '一時停止では無く、曲が選択されている場合実行可
        e.CanExecute = MediaList IsNot Nothing AndAlso MediaList.SelectedIndex <> -1 AndAlso Not Flasher.IsEnabled

    End Sub
#End Region

#Region "Pause"
    Private Sub Pause_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        MediaPause()
        ' Refreshes once after pausing, because Flasher no longer ticks to keep the position
        ' display current.
        PositionBar_Refresh()

    End Sub
    Private Sub Pause_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        '再生中なら実行可能
        e.CanExecute = Flasher.IsEnabled

    End Sub
#End Region

#Region "Stop"
    Private Sub Stop_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        ' Clears the source, so commands that need loaded media become disabled and the next Play
        ' starts from the first selected item.
        MediaStop()

    End Sub
    Private Sub Stop_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        '再生中のファイルがあるなら実行可能
        e.CanExecute = ViewScreen.Source IsNot Nothing

    End Sub
#End Region

#Region "PreviousTrack"
    Private Sub PreviousTrack_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        'パラメーターでHomeならHOMEルーチンを実行
        If e.Parameter = "home" Then
            ' The "home" parameter rewinds the current media instead of changing track.
            ViewScreen.Position = TimeSpan.Zero
            Return
        End If

        '通常、前のトラック
        MediaMove(True)

    End Sub
    ''' <summary>
    ''' Previous, Next, Stop and Shift all need media loaded into ViewScreen.
    ''' </summary>
    Private Sub PreviousTrack_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        '再生中のファイルがあるなら実行可能
        e.CanExecute = ViewScreen.Source IsNot Nothing

    End Sub
#End Region

#Region "NextTrack"
    Private Sub NextTrack_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        '通常、次のトラック
        MediaMove()

    End Sub
    Private Sub NextTrack_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        '再生中のファイルがあるなら実行可能
        e.CanExecute = ViewScreen.Source IsNot Nothing

    End Sub
#End Region

#Region "FastForward"
    Private Sub FastForward_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        ' Works as a toggle: any speed other than 1 is reset to 1 first.
        With SpeedRatio

            '倍速ならリセット
            If .Value <> 1 Then
                .Value = 1
                Return
            End If

            Select Case e.Parameter

                Case "slow"
                    ' The parameter only matters from normal speed. "slow" goes to the slider
                    ' minimum, "quick" to 1.3, and anything else to the maximum. For example, at
                    ' speed 1.3 a "slow" press returns to 1, not to the minimum.
                    .Value = .Minimum
                Case "quick"
                    .Value = 1.3
                Case Else
                    .Value = .Maximum

            End Select

        End With

    End Sub
    Private Sub FastForward_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        ' Always enabled, so the speed can be changed before any media is loaded.
        e.CanExecute = True

    End Sub
#End Region

#Region "Mute"
    Private Sub Mute_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        With ViewScreen

            'パラメータが0ならミュートの切り替え
            If e.Parameter = 0.0 Then
                .IsMuted = Not .IsMuted
                Return
            End If

            'それ以外ならパラメータの値をボリュームに指定
            .Volume = e.Parameter

        End With

    End Sub
    Private Sub Mute_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        '常に実行可能
        e.CanExecute = True

    End Sub
#End Region

#Region "Close"
    ''' <summary>
    ''' Each Close steps down one level: with "emaciated" it leaves full screen and minimizes;
    ''' otherwise it hides the About panel, then leaves full screen, then stops loaded media, and
    ''' only with none of these left does it close the window.
    ''' </summary>
    Private Sub Close_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        'パラメータで呼び出し元が異なる

        '痩せこけてる場合は強制
        If e.Parameter = "emaciated" Then

            ' Unchecking the button and calling with "button" leaves full screen and restores the
            ' window state saved on entry.
            FullButton.IsChecked = False
            WindowStatusChanger("button")

            ' Setting Normal before Minimized makes the window minimize from the Normal state
            ' rather than from whatever state full screen restored. Minimizing then pauses
            ' playback through Window_StateChanged.
            WindowState = WindowState.Normal
            WindowState = WindowState.Minimized

            '前面に表示されているパネルを消す
        ElseIf AboutPanel.Visibility = Visibility.Visible Then

            ' Hidden is enough here, because About_Click only tests for Visible and so shows the
            ' panel again on its next press.
            AboutPanel.Visibility = Visibility.Hidden

        Else

            'Escキーによる解除
            If FullButton.IsChecked Then
                ' "key" flips FullButton itself, so this press leaves full screen instead of
                ' stopping media.
                WindowStatusChanger("key")
                Return
            End If

            'それ以外なら変換終了、またはWindow終了
            If ViewScreen.Source IsNot Nothing Then MediaStop() Else Close()

        End If

    End Sub
    Private Sub Close_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        '常に実行可能
        e.CanExecute = True

    End Sub
#End Region

#Region "Shift"
    ''' <summary>
    ''' The parameter is passed to TimeSpan.Add, so it must be a TimeSpan; a negative one moves
    ''' back. The display is refreshed at once because it may not be ticking.
    ''' </summary>
    Private Sub Shift_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        '秒数をパラメータに応じずらす
        ViewScreen.Position = ViewScreen.Position.Add(e.Parameter)

        '表示の更新
        PositionBar_Refresh()

    End Sub
    Private Sub Shift_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        '再生中のファイルがあるなら実行可能
        e.CanExecute = ViewScreen.Source IsNot Nothing

    End Sub
#End Region

#Region "SelectAll"
    Private Sub SelectAll_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        With MediaList

            '選択しているなら除外
            If .SelectedIndex = -1 Then
                ' Acts as a toggle: with nothing selected it selects everything, and with any
                ' selection, even a partial one, it clears everything.
                .SelectAll()
            Else
                .UnselectAll()
            End If

        End With

    End Sub
    ''' <summary>
    ''' Needs at least one list item; the null-conditional covers calls made before MediaList
    ''' exists.
    ''' </summary>
    Private Sub SelectAll_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        '１つでも項目があるなら実行可能
        e.CanExecute = MediaList?.Items IsNot Nothing AndAlso MediaList.Items.Count > 0

    End Sub
#End Region

#Region "SelectReverse"
    Private Sub SelectReverse_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        'MediaList内のアイテムを取得
        For Each Item As String In MediaList.Items

            ' List items are file-name strings, so toggling each one's membership in SelectedItems
            ' inverts the selection. For example, with a, b and c where only b is selected, a and
            ' c end up selected.
            Dim Selected As IList = MediaList.SelectedItems

            '選択されているなら除外 でなければ選択
            If Selected.Contains(Item) Then
                Selected.Remove(Item)
            Else
                Selected.Add(Item)
            End If

        Next Item

    End Sub
    Private Sub SelectReverse_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        '１つでも項目があるなら実行可能
        e.CanExecute = MediaList?.Items IsNot Nothing AndAlso MediaList.Items.Count > 0

    End Sub
#End Region

#Region "FullScreen"
    ''' <summary>
    ''' The parameter tells WindowStatusChanger which control changed ("key", "menu", or anything
    ''' else for the button).
    ''' </summary>
    Private Sub FullScreen_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        '外的要因に関するパラメータ（ボタンならButton）
        WindowStatusChanger(e.Parameter)

    End Sub
    Private Sub FullScreen_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        '常に実行可能
        e.CanExecute = True

    End Sub
#End Region

#Region "Expand"
    Private Sub Expand_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        'どちらかでも展開されている場合は相手に切り替える
        Dim wasExpanded As Boolean() = {OperationConsole.IsExpanded, MediaConsole.IsExpanded}

        ' Cycles the two panels: if MediaConsole was expanded, only OperationConsole ends
        ' expanded; if only OperationConsole was expanded, both collapse; if neither was expanded,
        ' both expand.
        OperationConsole.IsExpanded = (Not wasExpanded(0)) Or wasExpanded(1)
        MediaConsole.IsExpanded = Not (wasExpanded(0) Or wasExpanded(1))

    End Sub
    Private Sub Expand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        '常に実行可能
        e.CanExecute = True

    End Sub
#End Region

#Region "OpenWords"
    Private Sub OpenWords_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        'テキスト開く
        Try
            ' Tag already holds the .txt path from SetMedia, and the file opens in its default
            ' application.
            Process.Start(Path.ChangeExtension(CType(OpenWords.Tag, String), ".txt"))
        Catch ex As Exception
            MessageBox.Show("テキストファイルを開けませんでした。" & Environment.NewLine & Environment.NewLine & ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub
    ''' <summary>
    ''' Enabled only while the text file next to the current media exists.
    ''' </summary>
    Private Sub OpenWords_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        'テキストファイルがあるなら実行可能
        e.CanExecute = Not String.IsNullOrWhiteSpace(CStr(OpenWords.Tag)) AndAlso File.Exists(CStr(OpenWords.Tag))

    End Sub
#End Region

#End Region


#Region "画面動作"

    'メディア再生
    Private Sub MediaPlay()

        'ソースが無ければ1件目をセットする
        If ViewScreen.Source Is Nothing Then
            ' Walks the items in list order rather than selection order, and loads the first
            ' selected one whose file still exists; SetMedia returning False skips missing files.
            For Each SelectedItem As String In MediaList.Items
                If MediaList.SelectedItems.Contains(SelectedItem) AndAlso SetMedia(SelectedItem) Then Exit For
            Next SelectedItem
        End If

        'ソースが無ければ処理を帰す
        If ViewScreen.Source Is Nothing Then Return

        'ソースがある場合
        ViewScreen.Play()
        ' The running timer marks "playing". With AutoExpand on, the media console collapses while
        ' playing and expands again on pause or stop.
        Flasher.Start()
        If AutoExpand.IsChecked Then MediaConsole.IsExpanded = False

    End Sub

    '一時停止
    Private Sub MediaPause()

        ' Pausing keeps Source, so Play resumes the same media instead of reloading.
        ViewScreen.Pause()
        Flasher.Stop()
        If AutoExpand.IsChecked Then MediaConsole.IsExpanded = True

    End Sub

    'メディア停止
    Private Sub MediaStop()

        ' Clearing Source is what later makes MediaPlay pick a new item and disables Stop,
        ' Previous, Next and Shift.
        ViewScreen.Stop()
        ViewScreen.Source = Nothing
        Flasher.Stop()
        ' Refreshes once so the position display reflects the stopped player, because Flasher no
        ' longer ticks.
        PositionBar_Refresh()
        MediaName = Nothing
        If AutoExpand.IsChecked Then MediaConsole.IsExpanded = True

    End Sub

    '前後曲再生処理
    Private Sub MediaMove(Optional back As Boolean = False)

        '変数宣言
        Dim currentName As String = MediaName, nextLocation As String = "", searchBegin As Integer, searchMove As Integer

        '前か後で条件分岐
        If back = True Then
            ' Backward search runs from the item before the current one down to index 0.
            searchBegin = 0 : searchMove = -1
        Else
            ' Forward search runs from the item after the current one up to the last index. For
            ' example, with 5 items and the current one at index 2, forward checks 3 and 4, and
            ' backward checks 1 and 0. If MediaName is not in the list, IndexOf gives -1: forward
            ' starts at 0, and backward starts at -2, so the loop does not run.
            searchBegin = MediaList.Items.Count - 1 : searchMove = 1
        End If

        '現在のファイル名から終点まで検索して
        For i As Integer = MediaList.Items.IndexOf(currentName) + searchMove To searchBegin Step searchMove

            'もう一度読み直して
            Dim NextObject As Object = MediaList.Items(i)

            '選択されていたら決定
            If MediaList.SelectedItems.Contains(NextObject) Then
                ' The first selected item in the search direction wins; unselected items are
                ' skipped.
                nextLocation = NextObject
                Exit For
            End If

        Next i

        '次のファイルが無い場合
        If nextLocation = "" Then

            '停止してリピート再生なら再度
            MediaStop()
            ' When no selected item is left, playback stops. With repeat on, MediaPlay starts
            ' again from the first selected item, because Source is now Nothing, even when moving
            ' backward.
            If RepeatButton.IsChecked Then MediaPlay()

        Else

            '開けなければその先から探し直す
            If SetMedia(nextLocation) = False Then
                ' A file that can no longer be opened is treated as the current one, so the
                ' recursive call searches on beyond it. The search ends once the list bound is
                ' reached.
                MediaName = nextLocation
                MediaMove(back)
            End If

        End If
    End Sub
#End Region


#Region "フルスクリーン切り替え"
    'ボタン操作
    Private StateBeforeFullScreen As WindowState

    ''' <summary>
    ''' The means argument says which control changed, so the other one can follow it; "key" flips
    ''' both, because a key press has no control state of its own.
    ''' </summary>
    Private Sub WindowStatusChanger(Optional means As String = "button")

        Select Case means

            Case "key"
                FullButton.IsChecked = Not FullButton.IsChecked
                FullMenu.IsChecked = FullButton.IsChecked

            Case "menu"

                FullButton.IsChecked = FullMenu.IsChecked

            Case Else

                ' Any other value, including the default "button", makes the menu follow the
                ' button.
                FullMenu.IsChecked = FullButton.IsChecked

        End Select

        '全画面化が有効なら
        If FullButton.IsChecked Then

            '現在の状態を記録
            StateBeforeFullScreen = WindowState

            '全画面化
            WindowStyle = Windows.WindowStyle.None
            ' Removing the border before maximizing lets the window cover the whole screen.
            WindowState = Windows.WindowState.Maximized

        Else

            WindowStyle = Windows.WindowStyle.SingleBorderWindow
            ' Returns to the state saved on entry. If full screen was never entered, the field
            ' still holds its default, WindowState.Normal.
            WindowState = StateBeforeFullScreen

        End If
    End Sub
#End Region



#Region "ドラッグ＆ドロップ対応"
    '移動属性設定
    Private Sub Window_DragOver(sender As Object, e As DragEventArgs)
        ' Only file drops are accepted, shown with the Link effect; anything else shows no drop.
        e.Effects = If(e.Data.GetDataPresent(DataFormats.FileDrop),
                        DragDropEffects.Link,
                        DragDropEffects.None)
        e.Handled = True
    End Sub

    'ドロップ
    Private Sub Window_Drop(sender As Object, e As DragEventArgs)

        'データがある場合
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' Brings the window forward, then passes the dropped paths through the same handling
            ' as command-line arguments.
            Activate()
            OpenDirectory(CType(e.Data.GetData(DataFormats.FileDrop), String()))
        End If

    End Sub
#End Region


#Region "フィルターパックを作成"
    ''' <summary>
    ''' Reads the ReceptiveFormat XML resource, whose root must be named Media. Each Format child
    ''' (with a Type attribute) becomes its own dialog filter, and each of its Extension children is
    ''' trimmed, lower-cased and added to that filter, to FilterPack(0) and to PureFilter. For
    ''' example, an Extension of " MP4 " adds "mp4" to both filters and ".mp4 " to PureFilter.
    ''' Clearing first lets the method be run again without doubling entries.
    ''' </summary>
    Private Sub MakeFilter()

        'XMLドキュメントを取得して
        Dim FileNamePack As IEnumerable(Of XElement) = XDocument.Parse(My.Resources.ReceptiveFormat).Elements("Media")
        '拡張子を格納する文字列
        Dim Extensions As New StringBuilder

        '既にあるアイテムを全て消し、全対象を追加する
        FilterPack.Clear()
        Dim FilterItem As New CommonFileDialogFilter With {.DisplayName = "全対象"}
        FilterPack.Add(FilterItem)

        '全Formatノードを取得し、順次処理する
        For Each FilterItemPart In FileNamePack.Elements.Where(Function(x As XElement) As Boolean
                                                                   ' Non-Format children of the root are ignored.
                                                                   Return x.Name = "Format"
                                                               End Function)

            '全対象に各項目の名前を追加して
            FilterItem = New CommonFileDialogFilter With {.DisplayName = FilterItemPart.Attribute("Type").Value.Trim}
            FilterPack.Add(FilterItem)
            '仮コレクションに追加 対象のすべての拡張県を追加
            For Each Extension As XElement In FilterItemPart.Elements.Where(Function(x As XElement) As Boolean
                                                                                Return x.Name = "Extension"
                                                                            End Function)

                'トリムして
                Dim apply As String = Extension.Value.Trim.ToLower

                '登録
                FilterItem.Extensions.Add(apply)
                ' Index 0 is the all-formats filter added before the loop, so it collects every
                ' extension of every format.
                FilterPack(0).Extensions.Add(apply)
                Extensions.Append(".").Append(apply).Append(ExtensionsSeparator)

            Next Extension

        Next FilterItemPart

        'リセット
        PureFilter = Extensions.ToString

    End Sub
#End Region

#Region "オープンメディアディレクトリ"

    ''' <summary>
    ''' Rebuilds the list from MediaDirectory. Any failure, such as a missing, inaccessible or
    ''' Nothing folder, shows a message and leaves the list empty.
    ''' </summary>
    Private Sub OpenDirectory()

        '停止 要素を削除
        MediaStop()
        ' Clears the list before reading, so a failure cannot leave entries from the previous
        ' folder.
        MediaList.ItemsSource = Nothing

        Try

            '■ データ収集
            Dim MediaFileName As String()

            '選択フォルダ内のファイル名を抽出
            MediaFileName = Directory.GetFiles(MediaDirectory)

            '■ ファイル属性を確認し、表示対象となっているファイルパスを抽出
            'フィルタ条件の初期は最も優先されるシステムファイル
            Dim AttributeFilter = FileAttributes.System

            'ピークモードでなければ隠されたファイルも除外する
            If PeekMode.IsChecked = False Then AttributeFilter = AttributeFilter Or FileAttributes.Hidden

            '属性でフィルタしたファイルパスだけにする
            MediaFileName = MediaFileName.Where(Function(filePath As String) As Boolean
                                                    ' Keeps a file only if it has none of the filter
                                                    ' bits. System files are always dropped, and hidden
                                                    ' files are dropped unless peek mode is on.
                                                    Return (File.GetAttributes(filePath) And (AttributeFilter)) = Nothing
                                                End Function).ToArray

            '■ 拡張子を抽出 対象の拡張子だけに分ける
            MediaFileName = MediaFileName.Where(Function(path As String) As Boolean
                                                    ' PureFilter holds each extension followed by the
                                                    ' separator, e.g. ".mp4 .m4a ". Both are searched
                                                    ' with the separator on each side, so ".m4" becomes
                                                    ' " .m4 " and does not match inside " .m4a ", and a
                                                    ' file without an extension (" ") matches nothing.
                                                    Return (ExtensionsSeparator & PureFilter).Contains(ExtensionsSeparator & IO.Path.GetExtension(path).ToLower & ExtensionsSeparator)
                                                End Function).ToArray

            '■ ファイル名を数字として処理してソート
            Select Case SortOrder
                ' 0 uses the default string comparer, 1 uses LogicalStringComparer, and any other
                ' value keeps the order GetFiles returned.
                Case 0
                    Array.Sort(MediaFileName)
                Case 1
                    '中間処理
                    Array.Sort(MediaFileName, New LogicalStringComparer)
            End Select
            'ファイルパスの最終部分を元に表示ファイル名を作成
            MediaList.ItemsSource = MediaFileName.Select(Function(path As String) As String
                                                             ' The list shows bare file names, so SetMedia has to
                                                             ' recombine them with MediaDirectory.
                                                             Return IO.Path.GetFileName(path)
                                                         End Function)

        Catch ex As Exception

            MessageBox.Show("指定されたフォルダを開けませんでした。" & Environment.NewLine & Environment.NewLine & ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

    End Sub


    '■ メディアディレクトリを開く
    Private Sub OpenDirectory(ParamArray media As String())

        'エラーが出たら一回で抜けるサブ

        Try

            ' Records whether a folder has been loaded. Only the first folder argument, or the
            ' folder of the first file argument, is used.
            Dim getMedia As Boolean = False

            For Each item As String In media

                ' Skips .exe arguments, which covers the program's own path that
                ' GetCommandLineArgs puts first.
                If item.ToLower.EndsWith(".exe") Then Continue For

                '「-」で始まるならオプションとして、
                Select Case item(0)
                    Case "/"c, "-"c

                        ' "/" options are read in their "-" form.
                        item = "-" & item.Substring(1)

                        Select Case True
                            Case item.StartsWith("-volume", StringComparison.OrdinalIgnoreCase)

                                Dim newValue As Double
                                ' Takes the number after "=". A negative value mutes, and values
                                ' above 1 are divided by 10 until they fit. For example,
                                ' -volume=75 gives 7.5 and then 0.75, and -volume=-30 mutes with
                                ' volume 0.3.
                                If PickValue(item, newValue) Then

                                    ViewScreen.IsMuted = newValue < 0
                                    newValue = Math.Abs(newValue)
                                    While newValue > 1 : newValue /= 10 : End While
                                    ViewScreen.Volume = newValue

                                End If

                            Case item.StartsWith("-speed", StringComparison.OrdinalIgnoreCase)


                                Dim newValue As Double
                                If PickValue(item, newValue) Then
                                    ' The speed value is passed to the slider unchanged.
                                    SpeedRatio.Value = newValue
                                End If


                            Case item.Equals("-peek", StringComparison.OrdinalIgnoreCase)

                                PeekMode.IsChecked = True

                            Case item.Equals("-exselection", StringComparison.OrdinalIgnoreCase)

                                MediaList.SelectionMode = SelectionMode.Extended

                            Case item.Equals("-fullscreen", StringComparison.OrdinalIgnoreCase)

                                ' "key" flips the current state, so giving this option twice
                                ' switches full screen back off.
                                WindowStatusChanger("key")

                            Case item.StartsWith("-left", StringComparison.OrdinalIgnoreCase)

                                Dim newValue As Double
                                If PickValue(item, newValue) Then
                                    ' Position and size options set the window's Left, Top, Width
                                    ' and Height directly from the parsed number.
                                    Left = newValue
                                End If

                            Case item.StartsWith("-top", StringComparison.OrdinalIgnoreCase)

                                Dim newValue As Double
                                If PickValue(item, newValue) Then
                                    Top = newValue
                                End If

                            Case item.StartsWith("-width", StringComparison.OrdinalIgnoreCase)

                                Dim newValue As Double
                                If PickValue(item, newValue) Then
                                    Width = newValue
                                End If

                            Case item.StartsWith("-height", StringComparison.OrdinalIgnoreCase)

                                Dim newValue As Double
                                If PickValue(item, newValue) Then
                                    Height = newValue
                                End If

                            ' Matches on the prefix, so any option starting with -nonrobot turns
                            ' AutoExpand off.
                            Case item.StartsWith("-nonrobot", StringComparison.OrdinalIgnoreCase)

                                AutoExpand.IsChecked = False

                            Case item.StartsWith("-sort", StringComparison.OrdinalIgnoreCase)

                                Dim newValue As Double
                                If PickValue(item, newValue) Then
                                    ' CInt rounds the value, and the order only takes effect on
                                    ' loads after this option.
                                    SortOrder = CInt(newValue)
                                End If

                        End Select

                        '「-」でなければファイルかフォルダとして処理
                        '一件目のフォルダだけに限定しよう
                    Case Else

                        'いずれにしてもフォルダ１件が前提
                        If getMedia = False AndAlso Directory.Exists(item) Then
                            '読み込みが完了したなら終わり
                            getMedia = True
                            'メディアを指定して 開く 全選択して終了
                            MediaDirectory = item
                            ' A folder argument loads that folder, selects every item and ends
                            ' argument handling, so options after it are ignored.
                            OpenDirectory()
                            MediaList.SelectAll()
                            Exit For
                        Else

                            '一件目がフォルダでない場合
                            If File.Exists(item) Then

                                '一件目がファイルで、フォルダがまだないなら
                                'フォルダからメディアの取得をする
                                If getMedia = False Then
                                    getMedia = True
                                    ' The first file argument loads its folder. Each file
                                    ' argument, this one included, is then selected by its name.
                                    MediaDirectory = Path.GetDirectoryName(item)
                                    OpenDirectory()
                                End If

                                'ファイル名に変換しリストで選択
                                MediaList.SelectedItems.Add(Path.GetFileName(item))

                            End If

                        End If
                End Select
            Next item

            '何も渡されなかったらマイビデオフォルダを読み込んで
            If getMedia = False Then
                ' With no usable folder or file, the user's Videos folder is loaded instead, with
                ' nothing selected.
                MediaDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyVideos)
                OpenDirectory()
            End If

            'スクロール
            If MediaList.SelectedIndex > -1 Then
                ' Scrolls so the first selected item is visible.
                MediaList.ScrollIntoView(MediaList.SelectedItem)
            End If


        Catch ex As Exception
            MessageBox.Show("指定されたフォルダを開けませんでした。" & Environment.NewLine & Environment.NewLine & ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub
#End Region


#Region "メディア設定"
    ''' <summary>
    ''' Returns False without changing anything when the file does not exist. Otherwise it sets
    ''' MediaName, loads the file into ViewScreen and stores the matching .txt path in
    ''' OpenWords.Tag; for example, "clip.mp4" gives "clip.txt" in the same folder.
    ''' </summary>
    Private Function SetMedia(name As String) As Boolean

        Dim mediaPath As String = Path.Combine(MediaDirectory, name)

        '有効なファイルであるなら
        If File.Exists(mediaPath) Then

            'メディア名を代入してそれごとに各値をセット
            MediaName = name
            ViewScreen.Source = New Uri(mediaPath)
            OpenWords.Tag = Path.ChangeExtension(mediaPath, ".txt")

            'こちらに返して
            Return True

        Else

            Return False

        End If

    End Function
#End Region


#Region "ポジションバー更新"
    '表示の更新
    Private Sub PositionBar_Refresh()

        'ポジションバーが有効であれば値を更新
        Dim Current As TimeSpan = ViewScreen.Position
        ' The bar is only moved while enabled, but the time text is always updated.
        If PositionBar.IsEnabled Then PositionBar.Value = Current.TotalSeconds
        Position.Text = Current.ToString("hh\:mm\:ss")

    End Sub
#End Region


#Region "ユーティリティーメソッド"
    'ミリ秒を丸めるため
    Private Function SecondToTimeSpan(value As Double) As TimeSpan

        ' Splits the value into whole seconds and milliseconds. For example, 12.3456 gives 12 s
        ' and Floor(345.6) = 345 ms. For -1.5, Floor gives -2 s plus 500 ms, which is -1.5 s in
        ' total.
        Dim intValue As Integer = CInt(Math.Floor(value))

        '            (  小数点 第一位以下  ).003      * 1000 = 003.00 = 3msec
        Dim mseconds As Integer = CInt(Math.Floor((value - intValue) * 1000))

        Return New TimeSpan(0, 0, 0, intValue, mseconds)

    End Function

    '数値チェック Doubleなので小数も通ります
    Private Function PickValue([option] As String, ByRef parameter As Double) As Boolean

        ' Parses the text after the first "=". Without one, IndexOf returns -1, so the whole
        ' option (such as "-speed") is parsed, and that fails and returns False. For example,
        ' "-speed=1.5" yields 1.5.
        Return Double.TryParse([option].Substring([option].IndexOf("="c) + 1), parameter)

    End Function
#End Region


End Class
