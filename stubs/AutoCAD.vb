' Stand-in for AutoCAD, a CAD system this machine does not have. It is a plain stand-in, not a
' rebuild. It has only the members that TextWork.AcadOut.vb (AcadOut) and TextWork.AcadOut2.vb (AcadOut2) call.
' The program reaches it through GetObject(, "AutoCAD.Application") (see GetObject.vb).
'
' Nothing is drawn. Each Add... call writes one line to standard output, and so does Rotate.
' Numbers use the invariant culture. Lengths (coordinates, radius, height) are rounded to 3
' decimals and printed without trailing zeros, e.g. 1000 or 1234.5. Angles are in radians with
' exactly 3 decimals, e.g. 1.571. Points print as x,y; z is not printed (the callers always pass 0).
' "lt=" is the name of the document's ActiveLinetype at the time of the call.
'
'   LINE x1,y1 -> x2,y2 lt=NAME
'   CIRCLE c=x,y r=R lt=NAME
'   ARC c=x,y r=R a=START..END lt=NAME        (counter-clockwise from START to END)
'   TEXT "text" at x,y h=H rot=0.000 lt=NAME  (AddText; a new text is horizontal)
'   ROTATE "text" base=x,y by=A -> at x,y rot=R
'                                             (Rotate on the object that AddText returned: it
'                                              turns the text by A about base. The "at" point is the
'                                              insertion point after the turn and R is the text's
'                                              rotation after it.)
'   LOAD NAME from FILE                       (Linetypes.Load)
'
' The example line TEXT "5m" at 1000,2000 h=250 rot=0.000 lt=ByLayer is followed by
' ROTATE "5m" base=1000,2000 by=1.571 -> at 1000,2000 rot=1.571 when the caller rotates it.
' Text that is never rotated (TextWork.AcadOut2.vb, the site-area label) only has its TEXT line.
'
' A new document's active linetype is "ByLayer". "ByLayer", "ByBlock" and "Continuous" are
' loaded. Any other name, such as "CENTER", raises an error from Linetypes.Item until
' Linetypes.Load has loaded it. This lets the callers' On Error Resume Next + Load path run.
' Loading a name that is already loaded does nothing.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace AutoCAD

    ''' <summary>The application object. GetObject returns one running instance.</summary>
    <ProgId("AutoCAD.Application")>
    Public Class AcadApplication
        Private ReadOnly mDocument As New AcadDocument()

        Public Property Visible As Boolean

        ''' <summary>The same document on every call.</summary>
        Public ReadOnly Property ActiveDocument As AcadDocument
            Get
                Return mDocument
            End Get
        End Property
    End Class

    Public Class AcadDocument
        Private ReadOnly mLinetypes As AcadLineTypes
        Private ReadOnly mModelSpace As AcadModelSpace

        Public Sub New()
            mLinetypes = New AcadLineTypes()
            ActiveLinetype = mLinetypes.Item("ByLayer")
            mModelSpace = New AcadModelSpace(Me)
        End Sub

        ''' <summary>
        ''' Callers keep the value in an Object and assign it back later. Under Option Strict Off that
        ''' Object converts back to AcadLineType.
        ''' </summary>
        Public Property ActiveLinetype As AcadLineType

        Public ReadOnly Property Linetypes As AcadLineTypes
            Get
                Return mLinetypes
            End Get
        End Property

        Public ReadOnly Property ModelSpace As AcadModelSpace
            Get
                Return mModelSpace
            End Get
        End Property
    End Class

    Public Class AcadLineType
        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
    End Class

    Public Class AcadLineTypes
        Private ReadOnly mLoaded As New Dictionary(Of String, AcadLineType)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New()
            For Each n As String In New String() {"ByLayer", "ByBlock", "Continuous"}
                mLoaded.Add(n, New AcadLineType(n))
            Next
        End Sub

        ''' <summary>Raises an error for a linetype that is not loaded.</summary>
        Public Function Item(Index As Object) As AcadLineType
            Dim name As String = CStr(Index)
            Dim lt As AcadLineType = Nothing
            If name Is Nothing OrElse Not mLoaded.TryGetValue(name, lt) Then
                Throw New ArgumentException("Key not found: linetype """ & name & """ is not loaded.")
            End If
            Return lt
        End Function

        Public Sub Load(Name As String, FileName As String)
            If Not mLoaded.ContainsKey(Name) Then
                mLoaded.Add(Name, New AcadLineType(Name))
            End If
            Console.WriteLine("LOAD " & Name & " from " & FileName)
        End Sub
    End Class

    Public Class AcadModelSpace
        Private ReadOnly mDocument As AcadDocument

        Friend Sub New(document As AcadDocument)
            mDocument = document
        End Sub

        Private Function Lt() As String
            Dim a As AcadLineType = mDocument.ActiveLinetype
            Return If(a Is Nothing, "", a.Name)
        End Function

        Public Sub AddLine(StartPoint As Double(), EndPoint As Double())
            Dim p1 = Copy(StartPoint), p2 = Copy(EndPoint)
            Console.WriteLine("LINE " & Pt(p1) & " -> " & Pt(p2) & " lt=" & Lt())
        End Sub

        Public Sub AddCircle(Center As Double(), Radius As Double)
            Dim c = Copy(Center)
            Console.WriteLine("CIRCLE c=" & Pt(c) & " r=" & Len3(Radius) & " lt=" & Lt())
        End Sub

        Public Sub AddArc(Center As Double(), Radius As Double, StartAngle As Double, EndAngle As Double)
            Dim c = Copy(Center)
            Console.WriteLine("ARC c=" & Pt(c) & " r=" & Len3(Radius) & " a=" & Ang(StartAngle) & ".." & Ang(EndAngle) & " lt=" & Lt())
        End Sub

        Public Function AddText(TextString As String, InsertionPoint As Double(), Height As Double) As AcadText
            Dim t As New AcadText(TextString, Copy(InsertionPoint))
            Console.WriteLine("TEXT """ & TextString & """ at " & Pt(t.InsertionPoint) & " h=" & Len3(Height) & " rot=" & Ang(0) & " lt=" & Lt())
            Return t
        End Function
    End Class

    Public Class AcadText
        Private mText As String
        Private mRotation As Double

        Friend Sub New(text As String, insertion As Double())
            mText = text
            InsertionPoint = insertion
        End Sub

        Friend Property InsertionPoint As Double()

        ''' <summary>Turns the text by RotationAngle (radians, counter-clockwise) about BasePoint.</summary>
        Public Sub Rotate(BasePoint As Double(), RotationAngle As Double)
            Dim b = Copy(BasePoint)
            Dim p = InsertionPoint
            Dim dx = p(0) - b(0), dy = p(1) - b(1)
            Dim c = Math.Cos(RotationAngle), s = Math.Sin(RotationAngle)
            InsertionPoint = New Double() {b(0) + dx * c - dy * s, b(1) + dx * s + dy * c, p(2)}
            mRotation += RotationAngle
            Console.WriteLine("ROTATE """ & mText & """ base=" & Pt(b) & " by=" & Ang(RotationAngle) &
                              " -> at " & Pt(InsertionPoint) & " rot=" & Ang(mRotation))
        End Sub
    End Class

    Friend Module Fmt
        ''' <summary>Copies the caller's point, because the callers reuse their arrays.</summary>
        Friend Function Copy(p As Double()) As Double()
            Dim r(2) As Double
            For i As Integer = 0 To Math.Min(2, p.Length - 1)
                r(i) = p(i)
            Next
            Return r
        End Function

        Friend Function Len3(v As Double) As String
            Dim r = Math.Round(v, 3)
            If r = 0 Then r = 0 ' no "-0"
            Return r.ToString("0.###", CultureInfo.InvariantCulture)
        End Function

        Friend Function Ang(v As Double) As String
            Dim r = Math.Round(v, 3)
            If r = 0 Then r = 0
            Return r.ToString("0.000", CultureInfo.InvariantCulture)
        End Function

        Friend Function Pt(p As Double()) As String
            Return Len3(p(0)) & "," & Len3(p(1))
        End Function
    End Module

End Namespace
