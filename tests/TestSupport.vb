Imports System.IO

''' <summary>
''' Answers the modal message boxes the program shows: a WinForms timer, started before the call,
''' ticks inside the box's own modal loop, records its caption and text, and closes it. A file
''' dialog gets FileName typed into its name box and is accepted, when FileName is set.
''' </summary>
Public Class MessageAnswer
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Public FileName As String
    Private WithEvents Tick As New Timer With {.Interval = 100}

    Public Sub New()
        Tick.Start()
    End Sub

    Private Sub Tick_Tick(sender As Object, e As EventArgs) Handles Tick.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If TypeOf f Is Form4 Then Continue For
            Dim Body = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Texts.Add(f.Text & ":" & If(Body?.GetValue(f), ""))
            Dim NameBox = f.Controls.OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
            If FileName IsNot Nothing AndAlso NameBox IsNot Nothing AndAlso f.AcceptButton IsNot Nothing Then
                NameBox.Text = FileName
                DirectCast(f.AcceptButton, Button).PerformClick()
            Else
                f.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Tick.Stop()
        Tick.Dispose()
    End Sub
End Class

Public Module Jwc

    Public Const Header As String = "hq|hs 100 100 100 100 100 100 100 100 100 100 100 100 100 100 100 100|" &
        "hcw 2 2.5 3 3.5 4 5 6 7 8 10|hch 2 2.5 3 3.5 4 5 6 7 8 10|lg0|ly0|lc1|lt1|cn5|#"

    ''' <summary>
    ''' Writes a jwc_temp.txt into a new folder, with the segments " x1 y1 x2 y2" after the
    ''' header, and points the program at it.
    ''' </summary>
    Public Function WriteJwc(ParamArray Segments() As String) As String
        Dim Folder = Path.Combine(Path.GetTempPath(), "jwc" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        sFilePathJ = Path.Combine(Folder, "jwc_temp.txt")
        File.WriteAllLines(sFilePathJ, Header.Split("|"c).Concat(Segments.Select(Function(s) " " & s)))
        Return sFilePathJ
    End Function

    ''' <summary>
    ''' Starts the main window on the file, as Jw_cad does, answering the message boxes.
    ''' </summary>
    Public Function StartForm(Answer As MessageAnswer) As Form4
        Dim f As New Form4
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>
    ''' Starts the window on the segments, lets Prepare mark the site and set the options, and
    ''' presses the job's button; returns what AutoCAD printed (empty for Jw_cad output).
    ''' </summary>
    Public Function Press(Segments() As String, Prepare As Action(Of Form4), Button As Func(Of Form4, Button),
                          Optional Answer As MessageAnswer = Nothing) As String
        WriteJwc(Segments)
        Dim Printed As New IO.StringWriter
        Dim Own = Answer Is Nothing
        If Own Then Answer = New MessageAnswer
        Dim Out = Console.Out
        Try
            Using f = StartForm(Answer)
                Prepare(f)
                Console.SetOut(Printed)
                Button(f).PerformClick()
            End Using
        Finally
            Console.SetOut(Out)
            If Own Then Answer.Dispose()
        End Try
        Return Printed.ToString()
    End Function

    ''' <summary>
    ''' The records that follow the written header: everything after the first lt line.
    ''' </summary>
    Public Function Records() As String()
        Return File.ReadAllLines(sFilePathJ)
    End Function

End Module

Public Module Site

    ''' <summary>
    ''' A 20000 × 15000 site, clockwise, with a road 6 m wide below its bottom line.
    ''' </summary>
    Public ReadOnly RoadSite As String() = {"10000 10000 10000 25000", "10000 25000 30000 25000", "30000 25000 30000 10000",
                                           "30000 10000 10000 10000", "0 4000 40000 4000"}

    ''' <summary>
    ''' Marks boundary line k (1-based) as a road whose far side runs through the two points,
    ''' as if they had been picked in the view.
    ''' </summary>
    Public Sub MarkRoad(f As Form4, k As Integer, x1 As Double, y1 As Double, x2 As Double, y2 As Double)
        ReDim stRoadPnt(1)
        stRoadPnt(0).ptX = x1 : stRoadPnt(0).ptY = y1
        stRoadPnt(1).ptX = x2 : stRoadPnt(1).ptY = y2
        f.PickCnt = 2
        f.NumericUpDownLine.Value = k
        f.ButtonDouro.PerformClick()
    End Sub

End Module
