Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class Utils

#Region "Private declarations"

    Private DEFAULT_WIDTH As Integer = 155
    Private DEFAULT_HEIGHT As Integer = 135
    Private Const BORDER_WIDTH As Integer = 5 ' in pixels.
    Private Const ICON_MAXHEIGHT As Integer = 32
    Private Const ICON_MAXWIDTH As Integer = 32
    Private Const BOTTOMIMAGE_MAXHEIGHT As Integer = 16
    Private Const TIMER_INTERVAL As Integer = 50 'ms
    Private DEFAULT_DPI As Integer = 96 'dots per inch by default
    Private X As Integer = 0
    Private Y As Integer = 0

    Private Enum TaskBarLocation
        Top
        Left
        Bottom
        Right
    End Enum

    Public Sub New(ByVal width As Integer, ByVal height As Integer)
        Me.DEFAULT_WIDTH = width
        Me.DEFAULT_HEIGHT = height
    End Sub

#End Region

#Region "getPreferredLocation()"

    Public Function getPreferredLocation() As Point
        Dim FormLocation As New Point()
        FormLocation.X = 0
        FormLocation.Y = 0

        Dim isTaskBarOnLeft_or_Top As Boolean
        isTaskBarOnLeft_or_Top = getTaskBarStatusReverse()

        Dim taskBarLoc As TaskBarLocation
        Dim screenArea As Rectangle = SystemInformation.WorkingArea
        taskBarLoc = getTaskBarLocation()
        Select Case (taskBarLoc)
            Case TaskBarLocation.Top
                If (isTaskBarOnLeft_or_Top) Then
                    'Taskbar in on left top corner
                    FormLocation.X = 0
                Else
                    'Taskbar is on right top corner
                    FormLocation.X = screenArea.Right - Me.DEFAULT_WIDTH
                End If
                FormLocation.Y = screenArea.Top
            Case TaskBarLocation.Bottom
                If (isTaskBarOnLeft_or_Top) Then
                    'Taskbar in on left bottom corner
                    FormLocation.X = 0
                Else
                    'Taskbar in on right bottom corner
                    FormLocation.X = screenArea.Right - Me.DEFAULT_WIDTH
                End If
                FormLocation.Y = screenArea.Bottom - Me.DEFAULT_HEIGHT
            Case TaskBarLocation.Left
                If (isTaskBarOnLeft_or_Top) Then
                    'Taskbar is on left top corner
                    FormLocation.Y = screenArea.Top
                Else
                    'Taskbar is on left bottom corner
                    FormLocation.Y = screenArea.Bottom - Me.DEFAULT_HEIGHT
                End If
                FormLocation.X = screenArea.Left
            Case TaskBarLocation.Right
                If (isTaskBarOnLeft_or_Top) Then
                    'Taskbar is on right top corner
                    FormLocation.Y = screenArea.Top
                Else
                    'Taskbar is on right bottom corner
                    FormLocation.Y = screenArea.Bottom - Me.DEFAULT_HEIGHT
                End If
                FormLocation.X = screenArea.Right - Me.DEFAULT_WIDTH
        End Select


        Return FormLocation

    End Function

#End Region
#Region "getTaskBarLocation()"

    ''' <summary>
    ''' Function determines the location of the taskbar
    ''' </summary>
    ''' <returns>Type of TaskBarLocation</returns>
    ''' <remarks></remarks>
    Private Function getTaskBarLocation() As TaskBarLocation
        Dim scnArea As Rectangle = SystemInformation.WorkingArea
        If (scnArea.Top = 0 And scnArea.Left = 0 And scnArea.Width = SystemInformation.VirtualScreen.Width) Then
            Return TaskBarLocation.Bottom
        ElseIf (scnArea.Left = 0 And scnArea.Top <> 0) Then
            Return TaskBarLocation.Top
        ElseIf (scnArea.Left <> 0 And scnArea.Top = 0) Then
            Return TaskBarLocation.Left
        Else
            Return TaskBarLocation.Right
        End If
    End Function

#End Region

#Region "getTaskBarStatusReverse()"

    ''' <summary>
    ''' Function which will return if the user interface language is right-to-left
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Private Function getTaskBarStatusReverse() As Boolean
        Dim languageId As Integer = Win32Helper.GetUserDefaultUILanguage
        Dim primaryLanguage As Integer = languageId And &H3FF
        If primaryLanguage = &H1 OrElse primaryLanguage = &HD Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region


End Class
