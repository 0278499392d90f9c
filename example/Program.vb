Imports System.IO
Imports System.Windows

''' <summary>
''' A host program's part and no more: reads the G-code file named on the command line, shows it in
''' a GCodeViewport3D, and puts a Ctrl+clicked line into the window's title.
''' </summary>
Module Program

    Private _lines As List(Of String)
    Private _window As Window

    <STAThread>
    Sub Main(args As String())
        _lines = File.ReadAllLines(args(0)).ToList()
        Dim builder As New GCodeGeometryBuilder()
        builder.Build(_lines)

        Dim view As New GCodeViewport3D()
        AddHandler view.LineClicked, AddressOf OnLineClicked
        view.LoadGeometry(builder)
        view.SetView(GCodeViewport3D.ViewPreset.Isometric)

        Dim app As New Application()
        _window = New Window With {.Title = args(0), .Width = 1000, .Height = 700, .Content = view}
        app.Run(_window)
    End Sub

    ''' <summary>Line indices count from 0; the title shows the line number an editor would.</summary>
    Private Sub OnLineClicked(gcodeLineIndex As Integer)
        _window.Title = $"Line {gcodeLineIndex + 1}: {_lines(gcodeLineIndex)}"
    End Sub

End Module
