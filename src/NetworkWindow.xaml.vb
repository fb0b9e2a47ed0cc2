' A dialog that lists network interfaces and lets the user choose one. The caller sets CurrentID
' before showing it and reads EnteredID once DialogResult is True. Loading and Refresh both fill
' the list through LoadItems, which preselects an entry. Each handler writes exceptions to Trace
' instead of raising them.
Imports System.ComponentModel
Imports System.Windows
Imports BravaNix.DataItems


Partial Class NetworkWindow

    Dim _CurrentID As String
    Dim _EnteredID As String


    ''' <summary>
    ''' Passed to GetNetInterfaces when the window loads.
    ''' </summary>
    Property CurrentID As String
        Set(value As String)
            _CurrentID = value
        End Set
        Get
            Return _CurrentID
        End Get
    End Property

    ''' <summary>
    ''' Stays empty unless OK succeeds with a non-blank ID.
    ''' </summary>
    Property EnteredID As String
        Set(value As String)
            _EnteredID = value
        End Set
        Get
            Return _EnteredID
        End Get
    End Property


    Public Sub New()
        _CurrentID = String.Empty
        _EnteredID = String.Empty
        '--- This call is required by the designer.
        InitializeComponent()
    End Sub

    Private Sub NetworkWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            LoadItems(CurrentID)
            ' Cleared on load, so only a confirmed OK leaves a value behind.
            _EnteredID = String.Empty
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Try
            DialogResult = False
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub cmdRefresh_Click(sender As Object, e As RoutedEventArgs) Handles cmdRefresh.Click
        Try
            ' Reloads with the selected interface's ID in place of CurrentID, and falls back to
            ' CurrentID when nothing is selected.
            Dim olItem As NetInterface = lvItems.SelectedItem
            If olItem Is Nothing Then
                LoadItems(CurrentID)
            Else
                LoadItems(olItem.ID)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        Try
            ' With no items listed, OK acts like Cancel instead of prompting.
            If lvItems.Items.Count = 0 Then
                DialogResult = False
            Else
                Dim StrVal As String
                If lvItems.SelectedItem Is Nothing Then
                    StrVal = String.Empty
                Else
                    StrVal = DirectCast(lvItems.SelectedItem, NetInterface).ID
                End If
                If String.IsNullOrWhiteSpace(StrVal) Then
                    MsgBox("Please select the network interface that should be used.", MsgBoxStyle.Exclamation, "Interface Required")
                Else
                    _EnteredID = StrVal
                    DialogResult = True
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Function LoadItems(ActiveID As String) As Boolean
        Dim bReturn As Boolean = True
        Try
            ' Source and view are cleared before fetching, so if GetNetInterfaces throws, the list
            ' stays empty and False is returned.
            lvItems.ItemsSource = Nothing
            lvItems.View = Nothing
            Dim netList As List(Of NetInterface) = NetworkInfo.GetNetInterfaces(ActiveID)
            lvItems.View = FindResource("ItemsGridView")
            lvItems.ItemsSource = netList

            'Select the active item, or the item if there is just one
            Dim lvCnt As Integer = lvItems.Items.Count
            If lvCnt > 0 Then
                For Each olItem As NetInterface In lvItems.Items
                    ' With one item, that item is selected even if it is not active. With three
                    ' items, the first active one wins. If none is active, nothing is selected and
                    ' OK will prompt.
                    If olItem.IsActive Or lvCnt = 1 Then
                        lvItems.SelectedItem = olItem
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            bReturn = False
            Trace.WriteLine(ex.ToString)
        End Try
        ' Returns False only when an exception was caught, and the callers here ignore it.
        Return bReturn
    End Function

End Class
