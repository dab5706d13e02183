' Stand-in for the parts of the Windows Runtime that MainPage calls (see README.md).
Imports System.IO
Imports <xmlns:x="http://schemas.microsoft.com/winfx/2006/xaml">
Imports Windows.Foundation
Imports Windows.UI.Input
Imports Windows.UI.Xaml.Controls
Imports Windows.UI.Xaml.Input

Namespace Windows
Friend Module Host
    Function Run(input As String, file As String, ParamArray args As String()) As Stream
        Dim p = Process.Start(New ProcessStartInfo(file, args) With {.RedirectStandardInput = True, .RedirectStandardOutput = True})
        p.StandardInput.Write(input)
        p.StandardInput.Close()
        Return p.StandardOutput.BaseStream
    End Function
End Module
End Namespace

Namespace Windows.Foundation
Public Structure Point
    Public X, Y As Double
End Structure
End Namespace

Namespace Windows.UI
Public Enum Colors : White : Red : End Enum
End Namespace

Namespace Windows.Devices.Input
Public Enum PointerDeviceType : Mouse : Touch : Pen : End Enum
End Namespace

Namespace Windows.UI.Input
Public Class PointerPointProperties
    Public IsLeftButtonPressed As Boolean
End Class

Public Class PointerPoint
    Public Position As Point
    Public PointerId As UInteger
    Public Properties As New PointerPointProperties
End Class
End Namespace

Namespace Windows.UI.Input.Inking
Public Enum InkManipulationMode : Inking : Erasing : End Enum
Public Enum InkRecognitionTarget : All : End Enum

Public Class InkStroke
    Public Selected As Boolean
    Friend Points As New List(Of Point)
End Class

Public Class InkRecognizer
    Public Name, Model As String
End Class

Public Class InkRecognitionResult
    Friend Candidates As IReadOnlyList(Of String)

    Public Function GetTextCandidates() As IReadOnlyList(Of String)
        Return Candidates
    End Function
End Class

Public Class InkManager
    Public Mode As InkManipulationMode
    Private strokes As New List(Of InkStroke)
    Private recognizer As InkRecognizer

    Public Sub ProcessPointerDown(p As PointerPoint)
        strokes.Add(New InkStroke)
        ProcessPointerUpdate(p)
    End Sub

    Public Sub ProcessPointerUpdate(p As PointerPoint)
        strokes.Last().Points.Add(p.Position)
    End Sub

    Public Sub ProcessPointerUp(p As PointerPoint)
        ProcessPointerUpdate(p)
    End Sub

    Public Function GetStrokes() As IReadOnlyList(Of InkStroke)
        Return strokes.ToArray()
    End Function

    Public Sub DeleteSelected()
        strokes.RemoveAll(Function(s) s.Selected)
    End Sub

    ''' <summary>
    ''' Lists the zinnia model files in a fixed folder as recognizers, unlike Windows, which returns
    ''' the installed handwriting recognizers.
    ''' </summary>
    Public Function GetRecognizers() As IReadOnlyList(Of InkRecognizer)
        Return Directory.GetFiles("/usr/share/tegaki/models/zinnia", "*.model").Select(
            Function(f) New InkRecognizer With {.Name = Path.GetFileNameWithoutExtension(f), .Model = f}).ToArray()
    End Function

    Public Sub SetDefaultRecognizer(r As InkRecognizer)
        recognizer = r
    End Sub

    ' A stroke that starts right of every earlier stroke's right edge begins a new character;
    ' zinnia gets each character's strokes in the order they were drawn.
    Public Function RecognizeAsync(target As InkRecognitionTarget) As Task(Of IReadOnlyList(Of InkRecognitionResult))
        ' The target argument is ignored and every stroke is recognized, and the task is already
        ' complete when returned, unlike the asynchronous operation in Windows.
        Dim characters As New List(Of List(Of InkStroke))
        Dim right = Double.NegativeInfinity
        For Each s In strokes.OrderBy(Function(k) k.Points.Min(Function(q) q.X))
            If s.Points.Min(Function(q) q.X) > right Then characters.Add(New List(Of InkStroke))
            characters.Last().Add(s)
            right = Math.Max(right, s.Points.Max(Function(q) q.X))
        Next
        Return Task.FromResult(Of IReadOnlyList(Of InkRecognitionResult))(characters.Select(AddressOf Recognize).ToArray())
    End Function

    Private Function Recognize(character As List(Of InkStroke)) As InkRecognitionResult
        Dim all = character.SelectMany(Function(s) s.Points)
        Dim left = all.Min(Function(q) q.X), top = all.Min(Function(q) q.Y)
        Dim width = all.Max(Function(q) q.X) - left, height = all.Max(Function(q) q.Y) - top
        Dim side = Math.Max(1, Math.Max(width, height))
        left -= (side - width) / 2
        top -= (side - height) / 2
        Dim text = $"(character (width {side})(height {side})(strokes " & String.Concat(strokes.Where(AddressOf character.Contains).Select(
            Function(s) "(" & String.Concat(s.Points.Select(Function(q) $"({q.X - left} {q.Y - top})")) & ")")) & "))"
        Dim output = Run(text, "zinnia", "-m", If(recognizer, GetRecognizers()(0)).Model, "-n", "5")
        Return New InkRecognitionResult With {.Candidates = New StreamReader(output).ReadToEnd().Split(vbLf, StringSplitOptions.RemoveEmptyEntries).Skip(1).Select(
            Function(line) line.Split(" "c)(0)).ToArray()}
    End Function

    ' Nothing reads them back.
    Public Sub UpdateRecognitionResults(results As IReadOnlyList(Of InkRecognitionResult))
    End Sub
End Class
End Namespace

Namespace Windows.Media.SpeechSynthesis
Public Class SpeechSynthesisStream
    Inherits MemoryStream
    Public ReadOnly Property ContentType As String = "audio/wav"
End Class

Public Class SpeechSynthesizer
    Public Function SynthesizeTextToStreamAsync(text As String) As Task(Of SpeechSynthesisStream)
        Dim stream As New SpeechSynthesisStream
        Run("", "espeak-ng", "-v", "ja", "--stdout", text).CopyTo(stream)
        stream.Position = 0
        Return Task.FromResult(stream)
    End Function
End Class
End Namespace

Namespace Windows.ApplicationModel.Activation
Public Class LaunchActivatedEventArgs
End Class
End Namespace

Namespace Windows.UI.Xaml
Public Class RoutedEventArgs
End Class

Public Class UIElement
    Public Event PointerPressed As EventHandler(Of PointerRoutedEventArgs)
    Public Event PointerMoved As EventHandler(Of PointerRoutedEventArgs)
    Public Event PointerReleased As EventHandler(Of PointerRoutedEventArgs)
    Public Event PointerExited As EventHandler(Of PointerRoutedEventArgs)

    Friend Sub Raise(kind As String, e As PointerRoutedEventArgs)
        Select Case kind
            Case "pressed" : RaiseEvent PointerPressed(Me, e)
            Case "moved" : RaiseEvent PointerMoved(Me, e)
            Case "released" : RaiseEvent PointerReleased(Me, e)
            Case "exited" : RaiseEvent PointerExited(Me, e)
        End Select
    End Sub
End Class

Public Class Application
    Public Shared Sub Start(callback As Func(Of Object, Application))
        ' Calls OnLaunched once and returns when it does, passing Nothing to the callback, whereas
        ' the platform's Start runs the app's message loop and passes initialization parameters.
        callback(Nothing).OnLaunched(New ApplicationModel.Activation.LaunchActivatedEventArgs)
    End Sub

    Protected Friend Overridable Sub OnLaunched(e As ApplicationModel.Activation.LaunchActivatedEventArgs)
    End Sub

    Public Shared Sub LoadComponent(component As Object, resourceLocator As Uri)
        ' Only elements with an x:Name are built, each as a bare control with no attributes,
        ' content or nesting applied, unlike the platform, which loads the whole XAML tree.
        For Each element In XDocument.Load(AppContext.BaseDirectory & resourceLocator.AbsolutePath).Descendants().Where(Function(d) d.@x:Name IsNot Nothing)
            Dim control = Activator.CreateInstance(Type.GetType("Windows.UI.Xaml.Controls." & element.Name.LocalName))
            component.GetType().GetProperty(element.@x:Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(component, control)
            Window.Current.Named(element.@x:Name) = control
        Next
    End Sub
End Class

Public Class Window
    Public Shared ReadOnly Current As New Window
    Public Content As Object
    Friend Named As New Dictionary(Of String, UIElement)

    Public Sub Activate()
        ' Unlike the platform, where Activate shows the window and returns, this reads console
        ' commands until input ends: a name alone prints the element, "click" clicks a button, and
        ' anything else is a pointer event with x, y and an optional pointer id that defaults to
        ' 1.
        Dim line = Console.ReadLine()
        Do Until line Is Nothing
            Dim words = line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            Dim element = Named(words(0))
            If words.Length = 1 Then
                Console.WriteLine($"{words(0)}: {element}")
            ElseIf words(1) = "click" Then
                CType(element, Button).PerformClick()
            Else
                Dim point As New PointerPoint With {.Position = New Point With {.X = Val(words(2)), .Y = Val(words(3))},
                    .PointerId = If(words.Length > 4, CUInt(words(4)), 1UI)}
                point.Properties.IsLeftButtonPressed = words(1) <> "released"
                element.Raise(words(1), New PointerRoutedEventArgs With {.Point = point, .Pointer = New Pointer With {.PointerId = point.PointerId}})
            End If
            line = Console.ReadLine()
        Loop
    End Sub
End Class
End Namespace

Namespace Windows.UI.Xaml.Input
Public Class Pointer
    Public PointerId As UInteger
    Public PointerDeviceType As Devices.Input.PointerDeviceType
End Class

Public Class PointerRoutedEventArgs
    Public Handled As Boolean
    Public Pointer As Pointer
    Friend Point As PointerPoint

    ''' <summary>
    ''' The relativeTo argument is ignored, so the raw position comes back without the coordinate
    ''' translation the platform does.
    ''' </summary>
    Public Function GetCurrentPoint(relativeTo As UIElement) As PointerPoint
        Return Point
    End Function
End Class
End Namespace

Namespace Windows.UI.Xaml.Media
Public Class SolidColorBrush
    Public Sub New(color As Colors)
    End Sub
End Class
End Namespace

Namespace Windows.UI.Xaml.Shapes
Public Class Line
    Inherits UIElement
    Public X1, Y1, X2, Y2, StrokeThickness As Double
    Public Stroke As Media.SolidColorBrush
End Class
End Namespace

Namespace Windows.UI.Xaml.Navigation
Public Class NavigationEventArgs
End Class
End Namespace

Namespace Windows.UI.Xaml.Controls
Public Class Page
    Protected Friend Overridable Sub OnNavigatedTo(e As Navigation.NavigationEventArgs)
    End Sub
End Class

Public Class Frame
    Public Content As Page

    Public Sub Navigate(sourcePageType As Type)
        Content = Activator.CreateInstance(sourcePageType)
        Content.OnNavigatedTo(New Navigation.NavigationEventArgs)
    End Sub
End Class

Public Class Canvas
    Inherits UIElement
    Public Background As Media.SolidColorBrush
    Public Children As New List(Of UIElement)

    Public Overrides Function ToString() As String
        Return $"{Children.Count} children"
    End Function
End Class

Public Class TextBox
    Inherits UIElement
    Public Text As String = ""

    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class

Public Class Button
    Inherits UIElement
    Public IsEnabled As Boolean = True
    Public Event Click As EventHandler(Of RoutedEventArgs)

    Friend Sub PerformClick()
        If IsEnabled Then RaiseEvent Click(Me, New RoutedEventArgs)
    End Sub

    Public Overrides Function ToString() As String
        Return If(IsEnabled, "enabled", "disabled")
    End Function
End Class

Public Class MediaElement
    Inherits UIElement
    Private source As Stream, mimeType As String

    Public Sub SetSource(stream As Stream, mimeType As String)
        source = stream
        Me.mimeType = mimeType
    End Sub

    Public Sub Play()
        Console.WriteLine($"MediaElement: playing {source.Length} bytes of {mimeType}")
    End Sub
End Class
End Namespace
