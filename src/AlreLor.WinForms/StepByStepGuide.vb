' Builds one tool window and reuses it to walk through a tutorial's lessons, which are read from
' the data file on first access and then cached. StartTutorial creates the window if needed.
' ShowLesson clamps the index, calls the owner's callback, fills the labels, stacks the controls
' top to bottom and places the window beside the target. Back and Next share m_Index; Next on the
' last lesson closes the window and runs the finished callback, while Close runs the cancelled
' one.
Imports System.IO
Imports DevExpress.Utils.VisualEffects
Imports DevExpress.XtraEditors

''' <summary>
''' A step-by-step tutorial: a small window with the text of one lesson at a time, placed next
''' to the element the lesson is about, with Back, Next and Close. Before a lesson is shown the
''' owner's setLesson(index) runs, which sets TargetElement and FlyoutLocation. The lesson texts
''' come from the data file Tutorials\&lt;name&gt;.txt next to the program: lessons separated by a
''' line "---", the first line of each lesson its title.
''' </summary>
Public Class StepByStepGuide

    Private ReadOnly m_Owner As Form
    Private ReadOnly m_Name As String
    Private ReadOnly m_SetLesson As Action(Of Integer)
    Private ReadOnly m_Finished As Action
    Private ReadOnly m_Cancelled As Action
    ''' <summary>
    ''' Added to 100 to scale the base 9 pt font: 0 keeps 9 pt, 50 gives 13.5 pt and -20 gives 7.2
    ''' pt. The title is always 2 pt larger.
    ''' </summary>
    Private ReadOnly m_TextSizeInPercents As Integer
    Private m_Lessons As List(Of String()) = Nothing
    ''' <summary>
    ''' Index of the lesson on screen, kept within 0 to Lessons.Count - 1 by ShowLesson.
    ''' </summary>
    Private m_Index As Integer = 0
    ''' <summary>
    ''' Reused across calls, and recreated by StartTutorial only once it is disposed; closing a
    ''' window shown without ShowDialog disposes it.
    ''' </summary>
    Private m_Flyout As XtraForm = Nothing
    Private m_lblTitle As LabelControl
    Private m_lblText As LabelControl
    Private m_btnBack As SimpleButton
    Private m_btnNext As SimpleButton

    Public Property FlyoutLocation As GuideFlyoutLocation = GuideFlyoutLocation.Default
    ''' <summary>
    ''' The control or ribbon element the lesson points at.
    ''' </summary>
    Public Property TargetElement As Object

    Public Sub New(owner As Form, name As String, setLesson As Action(Of Integer), finished As Action, Optional cancelled As Action = Nothing, Optional textSizeInPercents As Integer = 0)
        m_Owner = owner
        m_Name = name
        m_SetLesson = setLesson
        m_Finished = finished
        m_Cancelled = cancelled
        m_TextSizeInPercents = textSizeInPercents
    End Sub

    Public Shared ReadOnly Property LessonsFolder As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tutorials")
        End Get
    End Property

    ''' <summary>
    ''' The lessons of the tutorial, each as {title, text}.
    ''' </summary>
    Public ReadOnly Property Lessons As List(Of String())
        Get
            ' Loaded lazily, so a missing or unreadable file throws on the first access to
            ' Lessons, not in the constructor.
            If m_Lessons Is Nothing Then m_Lessons = ReadLessons(Path.Combine(LessonsFolder, m_Name & ".txt"))
            Return m_Lessons
        End Get
    End Property

    ''' <summary>
    ''' Leading blank lines of a section are dropped, and a section with only blank lines adds no
    ''' lesson. For example, "---", "Intro", "Hello", "---" gives one lesson, {"Intro", "Hello"},
    ''' and the empty section before the first "---" is ignored.
    ''' </summary>
    Public Shared Function ReadLessons(fileName As String) As List(Of String())
        Dim lessons As New List(Of String())
        Dim current As New List(Of String)
        Dim addLesson = Sub()
                            Dim lines = current.SkipWhile(Function(l) String.IsNullOrWhiteSpace(l)).ToList()
                            If lines.Count > 0 Then lessons.Add({lines(0).Trim(), String.Join(vbCrLf, lines.Skip(1)).Trim()})
                            current.Clear()
                        End Sub
        For Each line In File.ReadAllLines(fileName)
            If line.Trim() = "---" Then
                addLesson()
            Else
                current.Add(line)
            End If
        Next
        ' The last section has no closing "---", so it is flushed after the loop.
        addLesson()
        Return lessons
    End Function

    Public Sub StartTutorial(index As Integer)
        ' ShowLesson reads Lessons(0) even after clamping, so an empty tutorial must stop here.
        If Lessons.Count = 0 Then Throw New InvalidOperationException("The tutorial " & m_Name & " has no lessons.")
        If m_Flyout Is Nothing OrElse m_Flyout.IsDisposed Then CreateFlyout()
        ShowLesson(index)
        ' The Visible check avoids calling Show again when a tutorial is restarted while its
        ' window is open. The owner keeps the window above the owner form.
        If Not m_Flyout.Visible Then m_Flyout.Show(m_Owner)
    End Sub

    Private Sub CreateFlyout()
        m_Flyout = New XtraForm() With {.FormBorderStyle = FormBorderStyle.FixedToolWindow, .ShowInTaskbar = False, .StartPosition = FormStartPosition.Manual, .ClientSize = New Size(340, 170)}
        Dim fontSize As Single = 9.0! * (100 + m_TextSizeInPercents) / 100
        m_lblTitle = New LabelControl() With {.Location = New Point(10, 8), .AutoSizeMode = LabelAutoSizeMode.Vertical, .Width = 320}
        m_lblTitle.Font = New Font(m_Flyout.Font.FontFamily, fontSize + 2, FontStyle.Bold)
        m_lblText = New LabelControl() With {.Location = New Point(10, 34), .AutoSizeMode = LabelAutoSizeMode.Vertical, .Width = 320}
        m_lblText.Font = New Font(m_Flyout.Font.FontFamily, fontSize)
        m_btnBack = New SimpleButton() With {.Text = "Back", .Width = 75}
        m_btnNext = New SimpleButton() With {.Text = "Next", .Width = 75}
        Dim btnClose As New SimpleButton() With {.Text = "Close", .Width = 75}
        AddHandler m_btnBack.Click, Sub() ShowLesson(m_Index - 1)
        AddHandler m_btnNext.Click, Sub()
                                        If m_Index >= Lessons.Count - 1 Then
                                            m_Flyout.Close()
                                            m_Finished?.Invoke()
                                        Else
                                            ShowLesson(m_Index + 1)
                                        End If
                                    End Sub
        AddHandler btnClose.Click, Sub()
                                       m_Flyout.Close()
                                       m_Cancelled?.Invoke()
                                   End Sub
        m_Flyout.Controls.AddRange({m_lblTitle, m_lblText, m_btnBack, m_btnNext, btnClose})
        ' The Close button has no field, so it is kept in Tag for ShowLesson to reposition.
        m_Flyout.Tag = btnClose
    End Sub

    Private Sub ShowLesson(index As Integer)
        ' Out-of-range requests are pulled back, so an index of 7 with 5 lessons shows the last
        ' lesson (index 4), and Back on lesson 0 stays on 0.
        m_Index = Math.Max(0, Math.Min(index, Lessons.Count - 1))
        ' Must run before the window is positioned, since the callback sets the TargetElement and
        ' FlyoutLocation that FlyoutPosition reads.
        m_SetLesson?.Invoke(m_Index)
        m_Flyout.Text = $"{m_Name} tutorial - lesson {m_Index + 1} of {Lessons.Count}"
        m_lblTitle.Text = Lessons(m_Index)(0)
        m_lblText.Text = Lessons(m_Index)(1)
        ' The labels grow vertically at a width of 320, so the text top and the button row come
        ' from the label bottoms after the text is set. The window height follows, as button row
        ' top plus 34.
        m_lblText.Top = m_lblTitle.Bottom + 6
        Dim buttonsTop As Integer = m_lblText.Bottom + 12
        m_btnBack.Location = New Point(10, buttonsTop)
        m_btnNext.Location = New Point(175, buttonsTop)
        CType(m_Flyout.Tag, Control).Location = New Point(255, buttonsTop)
        m_btnBack.Enabled = m_Index > 0
        m_btnNext.Text = If(m_Index >= Lessons.Count - 1, "Finish", "Next")
        m_Flyout.ClientSize = New Size(340, buttonsTop + 34)
        m_Flyout.Location = FlyoutPosition(m_Flyout.Size)
    End Sub

    ''' <summary>
    ''' The target's screen rectangle: a control's own, otherwise the owner form's top area.
    ''' </summary>
    Private Function TargetBounds() As Rectangle
        Dim ctl = TryCast(TargetElement, Control)
        ' A control counts only if it has a handle and is visible. Otherwise, such as for a ribbon
        ' element or a hidden control, the owner's top band of at most 160 px is used, and without
        ' an owner the primary screen's working area.
        If ctl IsNot Nothing AndAlso ctl.IsHandleCreated AndAlso ctl.Visible Then Return ctl.RectangleToScreen(ctl.ClientRectangle)
        If m_Owner IsNot Nothing Then Return New Rectangle(m_Owner.Left, m_Owner.Top, m_Owner.Width, Math.Min(160, m_Owner.Height))
        Return Screen.PrimaryScreen.WorkingArea
    End Function

    Private Function FlyoutPosition(size As Size) As Point
        Dim r = TargetBounds()
        Dim p As Point
        ' Each case centres the window along one side of the target: above, left, right, or below
        ' by default.
        Select Case FlyoutLocation
            Case GuideFlyoutLocation.Top
                p = New Point(r.Left + (r.Width - size.Width) \ 2, r.Top - size.Height)
            Case GuideFlyoutLocation.Left
                p = New Point(r.Left - size.Width, r.Top + (r.Height - size.Height) \ 2)
            Case GuideFlyoutLocation.Right
                p = New Point(r.Right, r.Top + (r.Height - size.Height) \ 2)
            Case Else
                p = New Point(r.Left + (r.Width - size.Width) \ 2, r.Bottom)
        End Select
        Dim area = Screen.FromRectangle(r).WorkingArea
        ' Keeps the whole window inside the working area of the target's screen. For example, with
        ' the area's right edge at 1920 and a width of 340, an X of 1700 becomes 1580.
        Return New Point(Math.Max(area.Left, Math.Min(p.X, area.Right - size.Width)), Math.Max(area.Top, Math.Min(p.Y, area.Bottom - size.Height)))
    End Function

End Class
