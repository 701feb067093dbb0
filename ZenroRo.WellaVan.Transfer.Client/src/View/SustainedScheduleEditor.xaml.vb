' Presents a week as a grid of toggle buttons, seven day rows by forty-eight half-hour columns,
' and edits a SustainedSchedule's active periods through it. Each button's checked state is bound
' to one cell of a private array of seven Boolean collections. Assigning Schedule rebuilds that
' array from the schedule's periods. A left press records the start cell, and dragging previews
' the rectangle between the start and current cells with animations on the buttons. Releasing
' writes the chosen value into the array, then replaces the schedule's periods with the runs found
' in it.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Linq
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media.Animation
Imports ZenroRo.WellaVan.Transfer.Core

Namespace View

	''' <summary>
	''' Code-behind for the sustained schedule editor
	''' </summary>
	Partial Friend Class SustainedScheduleEditor
		Inherits UserControl

		''' <summary>
		''' Shared single-key-frame animations that force a button's IsChecked to True or False.
		''' Applying one overrides the bound value for the preview, and clearing it lets the binding
		''' show again.
		''' </summary>
		Private Shared ReadOnly _trueAnimation As BooleanAnimationUsingKeyFrames = CreateAnimation(True)
		Private Shared ReadOnly _falseAnimation As BooleanAnimationUsingKeyFrames = CreateAnimation(False)
		''' <summary>
		''' With 24 hours, each day row has 48 cells, and slot n starts at n / 2 hours; for example,
		''' slot 19 starts at 09:30.
		''' </summary>
		Private Const PeriodsPerHour As Integer = 2
		''' <summary>
		''' Grid (column, row) of the pressed button, or (-1, -1) when no press is in progress; the
		''' release handler tests this sentinel.
		''' </summary>
		Private _downPoint As Point = New Point(-1, -1)
		''' <summary>
		''' Grid (column, row) of the last cell entered while pressed, or (-1, -1) if the pointer
		''' has not moved since the press.
		''' </summary>
		Private _dragPoint As Point = New Point(-1, -1)
		''' <summary>
		''' Value the current press writes to every cell in the dragged rectangle: the opposite of
		''' the pressed button's state.
		''' </summary>
		Private _animationValue As Boolean

		''' <summary>
		''' The schedule property
		''' </summary>
		Public Shared ReadOnly ScheduleProperty As DependencyProperty = DependencyProperty.Register("Schedule", GetType(SustainedSchedule), GetType(SustainedScheduleEditor), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None, AddressOf OnScheduleChanged))

		''' <summary>
		''' Bound data
		''' </summary>
		Private Shared ReadOnly SelectionsProperty As DependencyProperty = DependencyProperty.Register("Selections", GetType(ObservableCollection(Of Boolean)()), GetType(SustainedScheduleEditor), New FrameworkPropertyMetadata(GenerateSelectionArray()))

		''' <summary>
		''' Initialises a new instance of the SustainedScheduleEditor object
		''' </summary>
		Public Sub New()
			' The metadata default array is one instance shared by every editor, so each editor
			' needs its own array, or toggling cells in one would change the others.
			Selections = GenerateSelectionArray()
			InitializeComponent()
		End Sub

		''' <summary>
		''' Handle load events
		''' </summary>
		Private Sub SustainedScheduleEditor_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
			' If the buttons already exist, the grid is built, and building it again on a later
			' Loaded would duplicate rows and children.
			If grdPeriods.Children.OfType(Of ToggleButton)().Any() Then Return

			' Row 0 holds the hour labels and column 0 the day names, so days occupy rows 1 to 7
			' and slots occupy columns 1 to 48.
			grdPeriods.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
			grdPeriods.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
			Dim lbl As TextBlock
			Dim i As Integer
			Dim ci = CultureInfo.CurrentCulture

			Dim dayStyle = DirectCast(FindResource("DayLabel"), Style)

			For i = 1 To 7
				grdPeriods.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
				' DayNames starts at Sunday, matching DayOfWeek order, so row i shows the day
				' whose Selections index is i - 1.
				lbl = New TextBlock With {.Style = dayStyle, .Text = ci.DateTimeFormat.DayNames(i - 1)}
				Grid.SetRow(lbl, i)
				grdPeriods.Children.Add(lbl)
			Next

			' Add columns
			For i = 1 To PeriodsPerHour * 24
				grdPeriods.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})

			Next

			' Add hours of day at top
			Dim hrStyle = DirectCast(FindResource("TimeLabel"), Style)
			Dim hrBorderStyle = DirectCast(FindResource("TimeLabelBorder"), Style)
			Dim t As Date = New Date(1, 1, 1, 0, 0, 0)

			For i = 1 To 24
				Dim brd = New Border() With {.Style = hrBorderStyle}
				lbl = New TextBlock With {.Style = hrStyle, .Text = t.ToShortTimeString}
				brd.Child = lbl
				' Each hour spans its two half-hour columns: hour 0 covers columns 1 and 2, and
				' hour 23 covers columns 47 and 48.
				Grid.SetColumn(brd, ((i - 1) * PeriodsPerHour) + 1)
				Grid.SetColumnSpan(brd, PeriodsPerHour)
				grdPeriods.Children.Add(brd)
				t = t.AddHours(1)
			Next

			' Add selectors
			Dim selStyle = DirectCast(FindResource("TimeSelector"), Style)

			For day As Integer = 1 To 7
				For slot = 1 To PeriodsPerHour * 24
					Dim btn As ToggleButton = New ToggleButton With {.Style = selStyle}
					AddHandler btn.PreviewMouseDown, AddressOf ToggleButtonMouseDown
					AddHandler btn.MouseMove, AddressOf ToggleButtonMouseMove

					' Each button binds to its own cell at (row - 1, column - 1). Setting an item
					' of an ObservableCollection raises a change notification, so the button
					' follows later writes to Selections.
					btn.SetBinding(ToggleButton.IsCheckedProperty, New Binding(String.Format(CultureInfo.InvariantCulture, "Selections[{0}][{1}]", day - 1, slot - 1)) With {.Source = Me})

					Grid.SetRow(btn, day)
					Grid.SetColumn(btn, slot)
					grdPeriods.Children.Add(btn)

				Next
			Next

		End Sub

		Private Shared Function GenerateSelectionArray() As ObservableCollection(Of Boolean)()
			' An upper bound of 6 gives seven collections, one per day, each filled with 48 False
			' values.
			Dim arr = New ObservableCollection(Of Boolean)(6) {}
			Dim i As Integer
			For i = 0 To arr.Length - 1
				arr(i) = New ObservableCollection(Of Boolean)(New Boolean(PeriodsPerHour * 24 - 1) {})
			Next
			Return arr
		End Function

		''' <summary>
		''' The schedule to bind to
		''' </summary>
		Public Property Schedule As SustainedSchedule
			Get
				Return DirectCast(GetValue(ScheduleProperty), SustainedSchedule)
			End Get
			Set(value As SustainedSchedule)
				SetValue(ScheduleProperty, value)
			End Set
		End Property

		''' <summary>
		''' Internal selection data
		''' </summary>
		Private Property Selections As ObservableCollection(Of Boolean)()
			Get
				Return DirectCast(GetValue(SelectionsProperty), ObservableCollection(Of Boolean)())
			End Get
			Set(value As ObservableCollection(Of Boolean)())
				SetValue(SelectionsProperty, value)
			End Set
		End Property

		''' <summary>
		''' Handle changes in the schedule property
		''' </summary>
		Private Shared Sub OnScheduleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
			DirectCast(d, SustainedScheduleEditor).OnScheduleChanged()
		End Sub

		''' <summary>
		''' Handle changes in the schedule property
		''' </summary>
		Private Sub OnScheduleChanged()
			Dim day As Integer
			Dim time As Integer

			' Clear all selections
			For day = 0 To Selections.Length - 1
				' Every cell is reset first, so a Nothing schedule or one with no periods leaves
				' an empty grid.
				With Selections(day)
					For time = 0 To .Count - 1
						.Item(time) = False
					Next
				End With
			Next

			' Update selections from the current schedule
			If Schedule IsNot Nothing AndAlso Schedule.ActivePeriods.Count <> 0 Then

				' Only assigning Schedule reaches this method; changes to its ActivePeriods
				' afterwards do not redraw the grid.
				For Each period In Schedule.ActivePeriods
					' The run is marked in the start day's row, using the Day directly as the row
					' index.
					With Selections(CType(period.Start.Day, Integer))
						Dim startTime As Integer = CType(Math.Floor(period.Start.Time.TotalHours * PeriodsPerHour), Integer)
						' The end slot counts from the start day's midnight, so the next day's
						' 00:00 gives 48. For example, 09:15 to 17:00 on one day gives start
						' floor(18.5) = 18 and end 34, marking slots 18 to 33.
						Dim endTime As Integer = CType(Math.Floor(((24 * (CType(period.End.Day, Integer) - CType(period.Start.Day, Integer))) + period.End.Time.TotalHours) * PeriodsPerHour), Integer)
						' The bound is clamped to the row length, so an end of 24:00 or later
						' fills to the row's last slot and nothing is marked in the following
						' day's row.
						For time = startTime To Math.Min(endTime, .Count) - 1
							.Item(time) = True
						Next
					End With
				Next
			End If

		End Sub

		''' <summary>
		''' Handle mouse down events on the toggle buttons
		''' </summary>
		Private Sub ToggleButtonMouseDown(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs)
			If e.ChangedButton = Input.MouseButton.Left AndAlso e.LeftButton = Input.MouseButtonState.Pressed Then
				Dim btn = TryCast(sender, ToggleButton)
				If btn IsNot Nothing Then
					_downPoint = New Point(Grid.GetColumn(btn), Grid.GetRow(btn))
					_animationValue = Not btn.IsChecked.Value
					' Capturing with SubTree keeps moves going to the buttons under the pointer
					' and brings the release to this control even away from the pressed button.
					Input.Mouse.Capture(Me, Input.CaptureMode.SubTree)
					' Marking the press handled stops the button toggling itself; the state is
					' applied on release by SaveChanges instead.
					e.Handled = True
				End If
			End If
		End Sub

		''' <summary>
		''' Handle mouse move events on the toggle buttons
		''' </summary>
		Private Sub ToggleButtonMouseMove(ByVal sender As Object, ByVal e As Input.MouseEventArgs)
			If e.LeftButton = Input.MouseButtonState.Pressed Then
				Dim btn = TryCast(sender, ToggleButton)
				If btn IsNot Nothing Then
					Dim candidatePoint = New Point(Grid.GetColumn(btn), Grid.GetRow(btn))
					' The rectangle is re-evaluated only when the pointer enters a different cell,
					' not on every move within one cell.
					If candidatePoint <> _dragPoint Then
						_dragPoint = candidatePoint
						ApplyTemporaryChanges(_downPoint, _dragPoint)
					End If
				End If
			End If
		End Sub

		''' <summary>
		''' Handle mouse up events on the toggle buttons
		''' </summary>
		Private Sub ToggleButtonMouseUp(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs) Handles Me.PreviewMouseUp
			' Only a left release that follows a recorded press is acted on.
			If e.ChangedButton = Input.MouseButton.Left AndAlso e.LeftButton = Input.MouseButtonState.Released AndAlso Not (_downPoint.X < 0 OrElse _downPoint.Y < 0) Then
				' A click without movement leaves the drag point at its sentinel, so only the
				' pressed cell is saved.
				If _dragPoint.X < 0 OrElse _dragPoint.Y < 0 Then
					SaveChanges(_downPoint, _downPoint)
				Else
					SaveChanges(_downPoint, _dragPoint)
				End If
				_downPoint = New Point(-1, -1)
				_dragPoint = New Point(-1, -1)
				Me.ReleaseMouseCapture()
				e.Handled = True
			End If
		End Sub

		''' <summary>
		''' Shows the pending state on the toggle buttons in the selection
		''' </summary>
		Private Sub ApplyTemporaryChanges(startPoint As Point, endPoint As Point)

			' A Rect built from two points spans both whatever the drag direction, so dragging up
			' or left gives the same inclusive cell range.
			Dim selectionRect = New Rect(startPoint, endPoint)

			' Add animations to all toggle buttons in the selection
			For Each toggle In (From btn In grdPeriods.Children.OfType(Of ToggleButton)() Let r = Grid.GetRow(btn) Let c = Grid.GetColumn(btn) Where selectionRect.Left <= c AndAlso c <= selectionRect.Right AndAlso selectionRect.Top <= r AndAlso r <= selectionRect.Bottom AndAlso Not DependencyPropertyHelper.GetValueSource(btn, ToggleButton.IsCheckedProperty).IsAnimated Select btn)
				If _animationValue Then
					toggle.BeginAnimation(ToggleButton.IsCheckedProperty, _trueAnimation)
				Else
					toggle.BeginAnimation(ToggleButton.IsCheckedProperty, _falseAnimation)
				End If
			Next

			' Remove animations from all toggle buttons outside the selection
			For Each toggle In (From btn In grdPeriods.Children.OfType(Of ToggleButton)() Let r = Grid.GetRow(btn) Let c = Grid.GetColumn(btn) Where (c < selectionRect.Left OrElse c > selectionRect.Right OrElse r < selectionRect.Top OrElse r > selectionRect.Bottom) AndAlso DependencyPropertyHelper.GetValueSource(btn, ToggleButton.IsCheckedProperty).IsAnimated Select btn)
				' Clearing the animation on buttons that left the rectangle lets their bound value
				' show again.
				toggle.BeginAnimation(ToggleButton.IsCheckedProperty, Nothing)
			Next

		End Sub

		''' <summary>
		''' Save changes to the list of selections
		''' </summary>
		Private Sub SaveChanges(startPoint As Point, endPoint As Point)

			' Set collection values
			Dim selectionRect = New Rect(startPoint, endPoint)
			' Rows and columns are one past the array indices because of the label row and column,
			' hence the minus one.
			For y = CType(selectionRect.Top, Integer) To CType(selectionRect.Bottom, Integer)
				With Selections(y - 1)
					For x = CType(selectionRect.Left, Integer) To CType(selectionRect.Right, Integer)
						.Item(x - 1) = _animationValue
					Next
				End With
			Next

			' Remove all animations
			For Each btn In grdPeriods.Children.OfType(Of ToggleButton)()
				' Animations are cleared only after Selections is written, so the buttons move
				' straight to the new bound values.
				btn.BeginAnimation(ToggleButton.IsCheckedProperty, Nothing)
			Next

			Dim p As Range(Of TimeOfWeek)
			If Schedule IsNot Nothing Then
				' The periods are rebuilt from the whole grid rather than patched, so the list
				' matches the checked cells.
				Schedule.ActivePeriods.Clear()
				For Each p In CalculatePeriods()
					Schedule.ActivePeriods.Add(p)
				Next
			End If
		End Sub

		''' <summary>
		''' From the selection list, create a list of the active periods
		''' </summary>
		Private Function CalculatePeriods() As IEnumerable(Of Range(Of TimeOfWeek))
			Dim periods As New List(Of Range(Of TimeOfWeek))
			For day As Integer = 0 To Selections.Length - 1
				' Find start of the period
				Dim start As Integer = -1
				' Day index 0 is Sunday, the same order used for the rows and in
				' OnScheduleChanged.
				Dim dow As DayOfWeek = CType(day, DayOfWeek)
				With Selections(day)
					For time = 0 To .Count - 1
						If .Item(time) Then
							' start holds the first slot of the open run, or -1 when no run is
							' open.
							If start < 0 Then start = time
						Else
							If start >= 0 Then
								' A run ends, exclusive, at the first unchecked slot. For example,
								' slots 18 to 33 checked and slot 34 unchecked gives 09:00 to
								' 17:00. The / operator divides as Double, so odd slots give half
								' hours.
								periods.Add(New Range(Of TimeOfWeek)(New TimeOfWeek(dow, TimeSpan.FromHours(start / PeriodsPerHour)), New TimeOfWeek(dow, TimeSpan.FromHours(CType(time, Double) / PeriodsPerHour))))
								start = -1
							End If
						End If
					Next
				End With

				' Handle any lingering end of the period
				If start >= 0 Then
					' A run reaching midnight ends at the next day's 00:00, but Saturday would
					' wrap to Sunday, so its run ends at Saturday 24:00 instead. OnScheduleChanged
					' maps both of these ends to slot 48.
					If dow = DayOfWeek.Saturday Then
						periods.Add(New Range(Of TimeOfWeek)(New TimeOfWeek(DayOfWeek.Saturday, TimeSpan.FromHours(start / PeriodsPerHour)), New TimeOfWeek(DayOfWeek.Saturday, New TimeSpan(24, 0, 0))))
					Else
						periods.Add(New Range(Of TimeOfWeek)(New TimeOfWeek(dow, TimeSpan.FromHours(start / PeriodsPerHour)), New TimeOfWeek(CType(day + 1, DayOfWeek), TimeSpan.Zero)))
					End If
				End If
			Next
			Return periods
		End Function

		''' <summary>
		''' Create animations binding to the checked state
		''' </summary>
		Private Shared Function CreateAnimation(endValue As Boolean) As BooleanAnimationUsingKeyFrames
			Dim animation = New BooleanAnimationUsingKeyFrames()
			' A single discrete key frame at time zero sets the value at once.
			animation.KeyFrames.Add(New DiscreteBooleanKeyFrame(endValue, KeyTime.FromTimeSpan(TimeSpan.Zero)))
			Return animation
		End Function

	End Class

End Namespace
