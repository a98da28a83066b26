' Stand-in for the FastColoredTextBox editor control, which no package registry here serves.
' It keeps only the members that FileFinder calls and does their work on a RichTextBox: text,
' ranges addressed by Place (line and column), colouring of ranges, selection and scrolling.
' Mono's RichTextBox paints no back colour, so the control paints range backgrounds itself, as
' a translucent layer over the freshly painted text after each repaint.
' Line numbers, folding, bookmarks and the other service colours are stored but not drawn.

''' <summary>Position in the text: column iChar on line iLine, both 0-based.</summary>
Public Structure Place
    Public iChar As Integer
    Public iLine As Integer

    Public Sub New(iChar As Integer, iLine As Integer)
        Me.iChar = iChar
        Me.iLine = iLine
    End Sub
End Structure

Public Enum StyleIndex
    None = 0
    All = &HFFFF
End Enum

Public Enum TextAreaBorderType
    None
    [Single]
    Shadow
End Enum

''' <summary>Fore and back colour given to a range by <see cref="Range.SetStyle"/>.</summary>
Public Class TextStyle
    Public ReadOnly Property ForeBrush As Brush
    Public ReadOnly Property BackgroundBrush As Brush

    Public Sub New(foreBrush As Brush, backgroundBrush As Brush, fontStyle As FontStyle)
        Me.ForeBrush = foreBrush
        Me.BackgroundBrush = backgroundBrush
    End Sub
End Class

Public Class TextChangedEventArgs
    Inherits EventArgs
End Class

''' <summary>Span of the text between two places of one editor.</summary>
Public Class Range
    Private ReadOnly _tb As FastColoredTextBox
    Public ReadOnly Property Start As Place
    Public ReadOnly Property [End] As Place

    Public Sub New(tb As FastColoredTextBox, start As Place, [end] As Place)
        _tb = tb
        Me.Start = start
        Me.End = [end]
    End Sub

    Public Sub SetStyle(style As TextStyle)
        _tb.Colora(Me, ColoreDi(style.ForeBrush, _tb.ForeColor), ColoreDi(style.BackgroundBrush, _tb.BackColor))
    End Sub

    Public Sub ClearStyle(styles As StyleIndex)
        _tb.Colora(Me, _tb.ForeColor, _tb.BackColor)
    End Sub

    Private Shared Function ColoreDi(brush As Brush, predefinito As Color) As Color
        Dim solid = TryCast(brush, SolidBrush)
        Return If(solid Is Nothing, predefinito, solid.Color)
    End Function
End Class

Public Class FastColoredTextBox
    Inherits RichTextBox

    Private _coloring As Boolean
    Private ReadOnly _sfondi As New List(Of Tuple(Of Integer, Integer, Color))
    Private Const WM_PAINT As Integer = &HF

    Public Shadows Event TextChanged As EventHandler(Of TextChangedEventArgs)

    Public Property ShowLineNumbers As Boolean
    Public Property IndentBackColor As Color
    Public Property PaddingBackColor As Color
    Public Property ServiceLinesColor As Color
    Public Property LineNumberColor As Color
    Public Property CaretColor As Color
    Public Shadows Property SelectionColor As Color
    Public Property CurrentLineColor As Color
    Public Property FoldingIndicatorColor As Color
    Public Property BookmarkColor As Color
    Public Property TextAreaBorder As TextAreaBorderType

    Public ReadOnly Property Range As Range
        Get
            Return New Range(Me, New Place(0, 0), PlaceDi(TextLength))
        End Get
    End Property

    Public Function GetRange(fromPlace As Place, toPlace As Place) As Range
        Return New Range(Me, fromPlace, toPlace)
    End Function

    Public Property Selection As Range
        Get
            Return New Range(Me, PlaceDi(SelectionStart), PlaceDi(SelectionStart + SelectionLength))
        End Get
        Set(value As Range)
            Dim inizio = PosizioneDi(value.Start)
            [Select](inizio, Math.Max(0, PosizioneDi(value.End) - inizio))
        End Set
    End Property

    Public Sub DoSelectionVisible()
        ScrollToCaret()
    End Sub

    Public Sub BeginUpdate()
        SuspendLayout()
    End Sub

    Public Sub EndUpdate()
        ResumeLayout()
    End Sub

    Public Sub ClearStylesBuffer()
        Range.ClearStyle(StyleIndex.All)
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' Colouring a range is not an edit of the text. New, cleared or edited text drops the
        ' painted backgrounds, and the whole control is repainted without them, so none is left
        ' over characters it was not set on.
        If _coloring Then Return
        If _sfondi.Count > 0 Then _sfondi.Clear() : Invalidate()
        RaiseEvent TextChanged(Me, New TextChangedEventArgs())
    End Sub

    Friend Sub Colora(r As Range, fore As Color, back As Color)
        Dim inizio = PosizioneDi(r.Start)
        Dim fine = PosizioneDi(r.End)
        If fine <= inizio Then Return
        Dim selStart = SelectionStart, selLength = SelectionLength
        _coloring = True
        Try
            [Select](inizio, fine - inizio)
            MyBase.SelectionColor = fore
            [Select](selStart, selLength)
        Finally
            _coloring = False
        End Try
        _sfondi.RemoveAll(Function(s) s.Item1 < fine AndAlso s.Item2 > inizio)
        If back <> BackColor Then _sfondi.Add(Tuple.Create(inizio, fine, back))
        Invalidate()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' A paint that covers part of the control would leave the layer of the last paint in the
        ' rest, and layers laid one over another hide the text: the whole control is repainted.
        If m.Msg = WM_PAINT AndAlso _sfondi.Count > 0 Then Invalidate()
        MyBase.WndProc(m)
        If m.Msg <> WM_PAINT OrElse _sfondi.Count = 0 OrElse Not IsHandleCreated Then Return
        Dim t = Text
        Using g = Graphics.FromHwnd(Handle)
            For Each s In _sfondi
                Using b As New SolidBrush(Color.FromArgb(110, s.Item3))
                    ' One rectangle for each line the range crosses.
                    Dim inizio = Math.Min(s.Item1, t.Length)
                    Do While inizio < s.Item2 AndAlso inizio < t.Length
                        Dim lf = t.IndexOf(ControlChars.Lf, inizio)
                        Dim fine = If(lf < 0, s.Item2, Math.Min(s.Item2, lf))
                        Dim p1 = GetPositionFromCharIndex(inizio), p2 = GetPositionFromCharIndex(fine)
                        If p2.Y <> p1.Y Then p2 = New Point(p1.X + Font.Height \ 2, p1.Y)
                        g.FillRectangle(b, p1.X, p1.Y, Math.Max(p2.X - p1.X, 2), Font.Height)
                        inizio = fine + 1
                    Loop
                End Using
            Next
        End Using
    End Sub

    ''' <summary>Lines end at LF only, as the text was loaded; a place past the end is clipped.</summary>
    Private Function PosizioneDi(p As Place) As Integer
        Dim t = Text
        Dim pos = 0
        For riga = 1 To p.iLine
            Dim lf = t.IndexOf(ControlChars.Lf, pos)
            If lf < 0 Then Return t.Length
            pos = lf + 1
        Next
        Return Math.Min(t.Length, pos + p.iChar)
    End Function

    Private Function PlaceDi(posizione As Integer) As Place
        Dim t = Text
        posizione = Math.Min(posizione, t.Length)
        Dim inizioRiga = If(posizione = 0, 0, t.LastIndexOf(ControlChars.Lf, posizione - 1) + 1)
        Dim riga = 0
        For i = 0 To inizioRiga - 1
            If t(i) = ControlChars.Lf Then riga += 1
        Next
        Return New Place(posizione - inizioRiga, riga)
    End Function
End Class
