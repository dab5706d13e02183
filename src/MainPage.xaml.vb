' Captures pointer strokes on myCanvas, draws them as red line segments for feedback and feeds the
' same points to an InkManager. The recognize button runs handwriting recognition on every stroke,
' shows the top candidates in TextBox1 and speaks them through MediaElement1. The clear button
' removes both the ink strokes and the drawn lines. myPenID links the pressed, moved and released
' handlers to one active pointer.
Imports Windows.UI.Input.Inking
Imports System.Threading.Tasks
Imports Windows.UI.Xaml.Controls
Imports Windows.Media.SpeechSynthesis
Imports Windows.UI.Input
Imports Windows.Devices.Input
Imports Windows.Foundation
Imports Windows.UI.Xaml
Imports Windows.UI.Xaml.Input
Imports Windows.UI.Xaml.Media

Public NotInheritable Class MainPage
    Inherits Page

    ''' <summary>
    ''' Start point of the next feedback segment; set on press and advanced on each move.
    ''' </summary>
    Private prevContactPoint As Point
    Private myInkManager As New InkManager()
    ''' <summary>
    ''' Pointer ID of the stroke in progress; reset to 0 on release so that other pointers' moves
    ''' and releases are ignored.
    ''' </summary>
    Private myPenID As UInteger

    Private currentContactPoint As Point
    Private readingText As String

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    ' タッチキャプチャーの実装… 
    Protected Overrides Sub OnNavigatedTo(e As Navigation.NavigationEventArgs)
        AddHandler myCanvas.PointerPressed, AddressOf myCanvas_PointerPressed
        AddHandler myCanvas.PointerMoved, AddressOf myCanvas_PointerMoved
        AddHandler myCanvas.PointerReleased, AddressOf myCanvas_PointerReleased
        ' Leaving the canvas ends the stroke the same way a release does.
        AddHandler myCanvas.PointerExited, AddressOf myCanvas_PointerReleased
    End Sub

    Private Sub myCanvas_PointerPressed(sender As Object, e As PointerRoutedEventArgs)

        Try
            Dim p As PointerPoint = e.GetCurrentPoint(myCanvas)
            prevContactPoint = p.Position
            Dim deviceType As PointerDeviceType = e.Pointer.PointerDeviceType
            ' A stroke starts only when the left button is reported pressed; otherwise myPenID is
            ' left unchanged.
            If (deviceType = PointerDeviceType.Pen Or deviceType = PointerDeviceType.Mouse Or deviceType = PointerDeviceType.Touch) And p.Properties.IsLeftButtonPressed Then
                myInkManager.ProcessPointerDown(p)
                myPenID = p.PointerId
                e.Handled = True
            End If
        Catch

        End Try

    End Sub

    Private Sub myCanvas_PointerMoved(sender As Object, e As PointerRoutedEventArgs)
        ' Moves from any pointer other than the tracked one are skipped, though they are still
        ' marked handled below.
        If e.Pointer.PointerId = myPenID Then
            recognizeButton.IsEnabled = True
            clearButton.IsEnabled = True

            Dim p As PointerPoint = e.GetCurrentPoint(myCanvas)
            currentContactPoint = p.Position

            ' InkManager only stores points, so each move adds a separate Line child to make the
            ' stroke visible.
            Dim line = New Shapes.Line With {
                .X1 = prevContactPoint.X,
                .Y1 = prevContactPoint.Y,
                .X2 = currentContactPoint.X,
                .Y2 = currentContactPoint.Y,
                .StrokeThickness = 5,
                .Stroke = New SolidColorBrush(Windows.UI.Colors.Red)
            }
            ' Advancing the start point makes consecutive segments join into a continuous path.
            prevContactPoint = currentContactPoint

            myCanvas.Children.Add(line)
            myInkManager.ProcessPointerUpdate(p)
        End If

        e.Handled = True
    End Sub

    Private Sub myCanvas_PointerReleased(sender As Object, e As PointerRoutedEventArgs)
        If e.Pointer.PointerId = myPenID Then
            Dim p As PointerPoint = e.GetCurrentPoint(myCanvas)
            myInkManager.ProcessPointerUp(p)
            myPenID = 0
        End If
        e.Handled = True
    End Sub

    Private Sub clearButton_Click(sender As Object, e As RoutedEventArgs) Handles clearButton.Click
        'テキストボックスをクリア
        TextBox1.Text = String.Empty

        ' Strokes are deleted by selecting all of them in Erasing mode, then the mode returns to
        ' Inking so new input is recorded again.
        myInkManager.Mode = InkManipulationMode.Erasing
        Dim strokes = myInkManager.GetStrokes
        For i As Integer = 0 To strokes.Count - 1
            strokes(i).Selected = True
        Next
        myInkManager.DeleteSelected()
        myCanvas.Background = New SolidColorBrush(Windows.UI.Colors.White)
        ' The feedback lines are canvas children, separate from the ink, so they are removed here.
        myCanvas.Children.Clear()
        myInkManager.Mode = InkManipulationMode.Inking
        'ボタンを使用不可
        recognizeButton.IsEnabled = False
        clearButton.IsEnabled = False
    End Sub

    Private Async Sub recognizeButton_Click(sender As Object, e As RoutedEventArgs) Handles recognizeButton.Click
        'ボタンを使用不可
        clearButton.IsEnabled = False
        '描画されたインク ストロークを選択
        Dim strokes = myInkManager.GetStrokes
        For i As Integer = 0 To strokes.Count - 1
            strokes(i).Selected = True
        Next
        '日本語手書き文字認識エンジンをセットする
        Dim targetName As String = "Microsoft 日本語手書き認識エンジン"
        Dim recognizers = myInkManager.GetRecognizers()
        ' The recognizer is matched by exact name; if none matches, the InkManager keeps its
        ' current default.
        For p As Integer = 0 To recognizers.Count - 1
            If targetName = recognizers.Item(p).Name Then
                myInkManager.SetDefaultRecognizer(recognizers.Item(p))
            End If
        Next
        'すべてのインク ストロークに対して、ハンドライティング処理を実行する
        Dim results = Await myInkManager.RecognizeAsync(InkRecognitionTarget.All)
        '結果を表示
        myInkManager.UpdateRecognitionResults(results)
        Dim str As String = String.Empty
        ' Each result adds its first candidate after a space, so results "a" and "b" give " a b".
        For Each result As InkRecognitionResult In results
            Dim candidates As IReadOnlyList(Of String)
            candidates = result.GetTextCandidates
            str &= " " & candidates(0)
            TextBox1.Text = str
        Next
        ' Keeps the recognized text for syokoVoice, which reads this field.
        readingText = TextBox1.Text
        '認識が終わったのでクリアボタンの使用を再開する
        clearButton.IsEnabled = True
        Await syokoVoice()

    End Sub

    ''' <summary>
    ''' Synthesizes readingText into an audio stream and plays it using the stream's own content
    ''' type.
    ''' </summary>
    Private Async Function syokoVoice() As Task
        Dim synth As New SpeechSynthesizer()
        Dim ss As SpeechSynthesisStream = Await synth.SynthesizeTextToStreamAsync(readingText)
        MediaElement1.SetSource(ss, ss.ContentType)
        MediaElement1.Play()
    End Function

End Class
