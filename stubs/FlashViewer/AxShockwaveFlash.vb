' Stand-in for the Flash ActiveX control of AxInterop.ShockwaveFlashObjects: no Flash player is to
' be had, so it keeps the movie it was given, whether it plays and the variables set on it, and
' paints them as text.
Imports System.Drawing
Imports System.Windows.Forms

Public Class AxShockwaveFlash
    Inherits Control

    Private ReadOnly _variables As New Dictionary(Of String, String)(StringComparer.Ordinal)
    Private _movie As String
    Private _playing As Boolean

    ''' <summary>
    ''' Loads a movie file into a level; level 0 replaces the movie and stops it.
    ''' </summary>
    Public Sub LoadMovie(layer As Integer, url As String)
        If layer = 0 Then
            _movie = url
            _playing = False
            _variables.Clear()
        End If
        Invalidate()
    End Sub

    Public Sub Play()
        _playing = True
        Invalidate()
    End Sub

    Public Sub SetVariable(name As String, value As String)
        _variables(name) = value
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If _movie Is Nothing Then Return
        Dim lines = {IO.Path.GetFileName(_movie) & If(_playing, "", " (stopped)")}.Concat(_variables.Select(Function(kv) kv.Key & " = " & kv.Value))
        TextRenderer.DrawText(e.Graphics, String.Join(Environment.NewLine, lines), Font, ClientRectangle, ForeColor, TextFormatFlags.WordBreak)
    End Sub

End Class
