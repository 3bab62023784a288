' On load, the window asks the user for a CSV file, parses each line into a Component and sets
' itself as its own DataContext. If the dialog is cancelled or parsing fails, the application
' ends. The text-changed handler raises PropertyChanged so bindings re-read FilteredComponents, a
' case-insensitive name filter over Components. A button click reads the Component from the
' button's Tag and sends an HTTP GET built from the txtIp text and that component's coordinates.
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.IO
Imports System.Linq
Imports System.Net.Http
Imports System.Windows
Imports System.Windows.Controls

Public Class MainWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Recomputed on every read; the query is lowercased but not trimmed, so a trailing space stays
    ''' part of the match.
    ''' </summary>
    Public ReadOnly Property FilteredComponents As IEnumerable(Of Component)
        Get
            Dim query = txtQuery.Text.ToLowerInvariant()

            If query.Trim = "" Then
                Return Components
            End If

            ' Matching is a lowercase substring test, so the query "Res" matches the name "Power
            ' resistor".
            Return Components.Where(Function (x) x.Name.ToLowerInvariant().Contains(query))
        End Get
    End Property

    Private ReadOnly Property Components As New List(Of Component)

    ''' <summary>
    ''' Appends to Components without clearing it and throws at the first bad line, so lines read
    ''' before that line stay added.
    ''' </summary>
    Private Sub LoadDatabase(file As String)
        ' Counts every physical line, blank ones included, so error messages give the real line
        ' number in the file.
        Dim lineNum = 1

        Using reader As New StreamReader(file)
            Do While reader.EndOfStream = False
                Dim line = reader.ReadLine()

                If line.Trim = "" Then
                    lineNum += 1
                    Continue Do
                End If

                Dim parts = line.Split(",", StringSplitOptions.None)

                If parts.Length < 3 Then
                    Throw New Exception($"Database file is invalid. Line {lineNum} is missing component postion coordinates.")
                End If

                ' The last two fields are the coordinates and the rest is rejoined as the name, so
                ' "Cap, 10uF,5,7" gives the name "Cap, 10uF" with X=5 and Y=7.
                Dim positionXStr = parts(parts.Length-2)
                Dim positionYStr = parts(parts.Length-1)
                Dim componentName = String.Join(",", parts.Take(parts.Length-2))

                Dim positionX As Integer
                If Not Integer.TryParse(positionXStr, positionX) Then
                    Throw New Exception($"Database file is invalid. Line {lineNum} has non-numeric coordinate.")
                End If

                Dim positionY As Integer
                If Not Integer.TryParse(positionYStr, positionY) Then
                    Throw New Exception($"Database file is invalid. Line {lineNum} has non-numeric coordinate.")
                End If

                ' Both coordinates must fall within 0 to 400 inclusive.
                If positionX < 0 Or positionY < 0 Or positionX > 400 Or positionY > 400 Then
                    Throw New Exception($"Database file is invalid. Line {lineNum} has coordinate value out of allowed range.")
                End If

                Me.Components.Add(New Component(componentName, positionX, positionY))
                lineNum += 1
            Loop
        End Using
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim ofd As New OpenFileDialog()
        ofd.Filter = "CSV Components Database (.csv)|*.csv|All files|*"

        Dim result = ofd.ShowDialog()
        ' ShowDialog returns a nullable Boolean, and a cancelled dialog ends the application.
        If result = True Then
            Try
                LoadDatabase(ofd.FileName)
                ' Set only after a successful load, so bindings first see the complete list.
                Me.DataContext = Me
            Catch ex As Exception
                MessageBox.Show("Error while loading database file. Details:" & vbNewLine & vbNewLine & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End
            End Try
        Else
            End
        End If
    End Sub

    Private Sub txtQuery_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' FilteredComponents has no backing field, so this notification is what makes bound views
        ' re-query it.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FilteredComponents"))
    End Sub

    Private Async Sub Button_Click(sender As Button, e As RoutedEventArgs)
        Dim component = DirectCast(sender.Tag, Component)
        Dim client As New HttpClient()

        Try
            If txtIp.Text.Trim = "" Then
                Throw New Exception("Missing Storage Box IP address in top textbox.")
            End If

            Dim response = Await client.GetAsync("http://" & txtIp.Text & $"/reach/{component.PositionX}/{component.PositionY}")

            ' Only status 200 counts as success.
            If response.StatusCode <> Net.HttpStatusCode.OK Then
                Throw New Exception($"Storage Box responded with error status code {response.StatusCode}.")
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            client.Dispose()
        End Try
    End Sub

End Class
