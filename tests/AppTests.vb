Imports System.IO
Imports RecognizeFreehandMoji
Imports Xunit

Public Class AppTests
    ''' <summary>
    ''' A single horizontal stroke written as console commands, where each "|" becomes a line break
    ''' in Run.
    ''' </summary>
    Private Const Ichi = "myCanvas pressed 20 150|myCanvas moved 150 150|myCanvas released 280 150|"

    ''' <summary>
    ''' Feeds the commands to standard input and runs the whole app, which returns once input ends,
    ''' and gives back the printed lines with empty ones dropped.
    ''' </summary>
    Private Shared Function Run(input As String) As String()
        Dim output As New StringWriter
        Console.SetIn(New StringReader(input.Replace("|", vbLf)))
        Console.SetOut(output)
        App.Main()
        Return output.ToString().Split(vbLf, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub DrawingFollowsOnlyThePointerThatPressed()
        Assert.Equal({"myCanvas: 2 children", "clearButton: enabled"},
                     Run("myCanvas pressed 20 150|myCanvas moved 150 150|myCanvas moved 150 300 2|myCanvas exited 150 300 2|myCanvas moved 200 150|myCanvas released 280 150|myCanvas moved 300 150|myCanvas|clearButton"))
    End Sub

    <Fact>
    Public Sub ClearingEmptiesTheTextTheCanvasAndTheInk()
        Dim lines = Run(Ichi & "recognizeButton click|clearButton click|TextBox1|myCanvas|recognizeButton|" &
                        "myCanvas pressed 380 80|myCanvas moved 520 80|myCanvas released 520 80|myCanvas pressed 340 220|myCanvas moved 560 220|" &
                        "myCanvas released 560 220|recognizeButton click|TextBox1")
        ' The first output line is skipped as the first playback report, and lines(4), the second
        ' playback report, is matched against itself because its byte count varies.
        Assert.Equal({"TextBox1: ", "myCanvas: 0 children", "recognizeButton: disabled", lines(4), "TextBox1:  二"}, lines.Skip(1))
    End Sub

    <Fact>
    Public Sub RecognizingShowsEachCharacterAndReadsItAloud()
        Dim lines = Run("recognizeButton click|" & Ichi & "myCanvas pressed 340 120|myCanvas moved 560 120|myCanvas released 560 120|" &
                        "myCanvas pressed 450 30|myCanvas moved 450 270|myCanvas exited 450 270|recognizeButton click|TextBox1")
        Assert.Equal("TextBox1:  一 十", lines(2))
        ' Field 2 of a playback line is its byte count, so reading two characters aloud must give
        ' more audio than the first click, which came before any ink was drawn.
        Assert.True(CInt(lines(1).Split(" "c)(2)) > CInt(lines(0).Split(" "c)(2)))
    End Sub
End Class
