Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' ListView column sizer.
''' Add a reference to this project and the following XML namespace to your
''' Window or UserControl:
'''   xmlns:ui="clr-namespace:ZenroRo.UI;assembly=ZenroRo.UI"
''' 
''' Once the namespace has been added, a ListView in that window can have
''' specifc column size set using proportion.
''' Ex.
'''   <ListView ui:GridViewColumnSizer.SizeMode="Proportional">
'''      <ListView.View>
'''         <GridView>
'''            <GridViewColumn Header="Column 1" DisplayMemberBinding="{Binding Path=Column1Value}" 
'''                            ui:GridViewColumnSizer.ProportionalSize="0.667" />
'''            <GridViewColumn Header="Column 2" DisplayMemberBinding="{Binding Path=Column2Value}" 
'''                            ui:GridViewColumnSizer.ProportionalSize="0.333"/>
'''                            
'''         </GridView>
'''      </ListView.View>
'''   </Listview>
'''   
'''   In this case the listview will have two columns.
'''   The first column will take up two thirds of the width of the ListView.
'''   The second column will take up the remaining one third of the space.
'''   
'''   Any columns which have a negative proportional size set will receive an equal
'''   portion of any remaining space. Columns which have no proportional size set
'''   keep their own width.
'''   
'''   So, if we modify the above listview to the following:
'''      <ListView ui:GridViewColumnSizer.SizeMode="Proportional">
'''         <ListView.View>
'''            <GridView>
'''               <GridViewColumn Header="Column 1" DisplayMemberBinding="{Binding Path=Column1Value}" 
'''                               ui:GridViewColumnSizer.ProportionalSize="0.4" />
'''               <GridViewColumn Header="Column 2" DisplayMemberBinding="{Binding Path=Column2Value}"
'''                               ui:GridViewColumnSizer.ProportionalSize="-1" />
'''               <GridViewColumn Header="Column 3" DisplayMemberBinding="{Binding Path=Column3Value}"
'''                               ui:GridViewColumnSizer.ProportionalSize="-1" />
'''            </GridView>
'''         </ListView.View>
'''      </Listview>
'''   
'''   In this case the listview will have three columns.
'''   The first column will take up two fifths of the width of the ListView.
'''   The second and third column will take up the equal and shared the remaining width.
''' 
''' This class was created with help from:
'''    http://www.codeproject.com/Articles/39903/Resize-Column-Width-to-Fit-Space
''' </summary>
''' 
Public Class GridViewColumnSizer
   Inherits DependencyObject

   ' Note: The following References were used in the creation of this class:
   '       http://web.archive.org/web/20080302085510/http://www.codeproject.com/KB/WPF/gridview_layout_management.aspx

   ''' <summary>
   ''' Determines what mode columnsizer will operat in
   ''' </summary>
   Public Shared ReadOnly SizeModeProperty As DependencyProperty = _
         DependencyProperty.RegisterAttached("SizeMode", _
          GetType(GridViewSizeMode), GetType(GridViewColumnSizer), _
            New UIPropertyMetadata(GridViewSizeMode.Normal, AddressOf OnSizeModeChanged))

   ''' <summary>
   ''' Takes a ListView, so in XAML SizeMode attaches only to list views. The change callback also
   ''' throws ArgumentException for any other target.
   ''' </summary>
   Public Shared Function GetSizeMode(ByVal element As ListView) As GridViewSizeMode
      Return CType(element.GetValue(GridViewColumnSizer.SizeModeProperty), GridViewSizeMode)
   End Function

   Public Shared Sub SetSizeMode(ByVal element As ListView, ByVal value As GridViewSizeMode)
      element.SetValue(GridViewColumnSizer.SizeModeProperty, value)
   End Sub

   ''' <summary>
   ''' Determines the proportional size of the column when ColumnSizer is operating
   ''' in the proportional mode. The sum of all columns proportions must not exceed 1.
   ''' 
   ''' Note: A negative proportion gives the column an equal share of the space
   ''' that remains after the columns with positive proportions have been sized.
   ''' </summary>
   Public Shared ReadOnly ProportionalSizeProperty As DependencyProperty = _
      DependencyProperty.RegisterAttached("ProportionalSize", GetType(Double), _
                                          GetType(GridViewColumnSizer), _
                                          New UIPropertyMetadata(Double.NaN))

   ''' <summary>
   ''' NaN is the default and means no proportion is set. That column keeps its own width, and its
   ''' ActualWidth is subtracted before the shared space is divided.
   ''' </summary>
   Public Shared Function GetProportionalSize(ByVal element As GridViewColumn) As Double
      Return CDbl(element.GetValue(GridViewColumnSizer.ProportionalSizeProperty))
   End Function

   Public Shared Sub SetProportionalSize(ByVal element As GridViewColumn, ByVal value As Double)
      element.SetValue(GridViewColumnSizer.ProportionalSizeProperty, value)
   End Sub

   ''' <summary>
   ''' A list of columns to apportion relative sizes. This is used when the sizemode is
   ''' set to stretch to store any columns not explicity sized.
   ''' </summary>
   Private Shared ReadOnly UnsizedColumnsProperty As DependencyProperty = _
      DependencyProperty.RegisterAttached("UnsizedColumns", GetType(List(Of GridViewColumn)), _
                                          GetType(GridViewColumnSizer), _
                                          New PropertyMetadata(CType(Nothing, PropertyChangedCallback)))

   ''' <summary>
   ''' Holds the cached stretch list for each ListView. Nothing means the list is rebuilt on the
   ''' next sizing pass.
   ''' </summary>
   Private Shared Function GetUnsizedColumns(ByVal element As UIElement) As List(Of GridViewColumn)
      Return DirectCast(element.GetValue(GridViewColumnSizer.UnsizedColumnsProperty), List(Of GridViewColumn))
   End Function

   Private Shared Sub SetUnsizedColumns(ByVal element As UIElement, ByVal value As List(Of GridViewColumn))
      element.SetValue(GridViewColumnSizer.UnsizedColumnsProperty, value)
   End Sub

#Region "Event Handling"

   ''' <summary>
   ''' Attach/Detach the sizing handlers to the listview
   ''' </summary>
   Private Shared Sub OnSizeModeChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
      Dim lv = TryCast(d, ListView)
      If lv Is Nothing Then Throw New ArgumentException("This property may only be used on ListViews.")

      Dim oldMode As GridViewSizeMode = CType(e.OldValue, GridViewSizeMode)
      Dim newMode As GridViewSizeMode = CType(e.NewValue, GridViewSizeMode)

      ' Only a switch to or from Normal touches the handlers. Moving between Stretch and
      ' Proportional keeps the existing ones, so each is attached once.
      If newMode = GridViewSizeMode.Normal Then
         ' Remove Handlers, we are no longer managing any of columns
         RemoveHandler lv.Loaded, AddressOf lv_Loaded
         RemoveHandler lv.Unloaded, AddressOf lv_Unloaded
         RemoveHandler lv.SizeChanged, AddressOf lv_SizeChanged
         ViewDescriptor.RemoveValueChanged(lv, AddressOf lv_ViewChanged)
         ItemsSourceDescriptor.RemoveValueChanged(lv, AddressOf lv_ItemsSourceChanged)

         ' The presenter handler is attached only in Loaded, so it is removed only when the list
         ' has loaded.
         If (lv.IsLoaded) Then
            ' Remove scrollbar watcher
            ScrollWidthDescriptor.RemoveValueChanged(LocalVisualTreeHelper.FindVisualChild(Of ScrollContentPresenter)(lv), AddressOf ScrollContentPresenter_ActualWidthChanged)
         End If
      ElseIf oldMode = GridViewSizeMode.Normal Then
         ' Add handlers, we now need to manage the coloumns sizes
         AddHandler lv.Loaded, AddressOf lv_Loaded
         ' Unloaded releases what Loaded attaches, so the static descriptors do not keep the list.
         AddHandler lv.Unloaded, AddressOf lv_Unloaded
         ' The presenter's ActualWidth is watched too, because it changes when the vertical
         ' scrollbar appears or disappears even if the ListView itself keeps its size.
         AddHandler lv.SizeChanged, AddressOf lv_SizeChanged
         ' A list that has already loaded gets no further Loaded, so it is sized now.
         If lv.IsLoaded Then lv_Loaded(lv, Nothing)
      End If
   End Sub

   ''' <summary>
   ''' Keep size of grid sizer up to date on load
   ''' </summary>
   Private Shared Sub lv_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
      Dim lv = TryCast(sender, ListView)
      If lv Is Nothing Then Return

      ' A new View invalidates the cached stretch columns, and a new ItemsSource can toggle the
      ' scrollbar.
      ViewDescriptor.AddValueChanged(lv, AddressOf lv_ViewChanged)
      ItemsSourceDescriptor.AddValueChanged(lv, AddressOf lv_ItemsSourceChanged)

      ' The presenter exists only once the template is applied, which is why this waits for
      ' Loaded. If it is missing, no sizing happens here.
      Dim presenter = LocalVisualTreeHelper.FindVisualChild(Of ScrollContentPresenter)(lv)
      If presenter IsNot Nothing Then
         ' To monitor the scrollbar visiblity.
         ScrollWidthDescriptor.AddValueChanged(presenter, AddressOf ScrollContentPresenter_ActualWidthChanged)

         ' Update the sizes
         SetColumnWidths(lv)
      End If
   End Sub

   ''' <summary>
   ''' Release what Loaded attached, so the static descriptors do not keep the listview alive
   ''' </summary>
   Private Shared Sub lv_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
      Dim lv = TryCast(sender, ListView)
      If lv Is Nothing Then Return

      ViewDescriptor.RemoveValueChanged(lv, AddressOf lv_ViewChanged)
      ItemsSourceDescriptor.RemoveValueChanged(lv, AddressOf lv_ItemsSourceChanged)
      Dim presenter = LocalVisualTreeHelper.FindVisualChild(Of ScrollContentPresenter)(lv)
      If presenter IsNot Nothing Then ScrollWidthDescriptor.RemoveValueChanged(presenter, AddressOf ScrollContentPresenter_ActualWidthChanged)
   End Sub


   ''' <summary>
   ''' Keep the size of ListView sizer up to date on rezie
   ''' </summary>
   Private Shared Sub lv_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
      Dim lv = TryCast(sender, ListView)

      ' Resizes before load are ignored, because Loaded performs the first sizing.
      If lv IsNot Nothing AndAlso lv.IsLoaded Then
         ' Update the sizes
         SetColumnWidths(lv)
      End If
   End Sub

   ''' <summary>
   ''' Clear cache of unsized columns since view has changed potentially
   ''' Recalculates everything too since lets be honest that's what they
   ''' probably want
   ''' </summary>
   Private Shared Sub lv_ViewChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim lv = TryCast(sender, ListView)
      If lv IsNot Nothing Then
         ' Clearing the cache makes the next stretch pass pick the unsized columns from the new
         ' view.
         SetUnsizedColumns(lv, Nothing)
         If lv.IsLoaded Then SetColumnWidths(lv)
      End If
   End Sub

   Private Shared ReadOnly ViewDescriptor As DependencyPropertyDescriptor = DependencyPropertyDescriptor.FromProperty(ListView.ViewProperty, GetType(ListView))

   ''' <summary>
   ''' Recalculate widths
   ''' </summary>
   Private Shared Sub lv_ItemsSourceChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim lv = TryCast(sender, ListView)
      If lv IsNot Nothing AndAlso lv.IsLoaded Then
         SetColumnWidths(lv)
      End If
   End Sub

   Private Shared ReadOnly ItemsSourceDescriptor As DependencyPropertyDescriptor = DependencyPropertyDescriptor.FromProperty(ItemsControl.ItemsSourceProperty, GetType(ListView))

   ''' <summary>
   ''' Used to monitor the scrollbar visiblity, so that we can resize accordingly
   ''' </summary>
   Private Shared ReadOnly ScrollWidthDescriptor As DependencyPropertyDescriptor = DependencyPropertyDescriptor.FromProperty(FrameworkElement.ActualWidthProperty, GetType(ScrollContentPresenter))

   ''' <summary>
   ''' This is not ideal, cause if we remove it we still use the correct size
   ''' but if the scrollbar is invisible/visible it will recalculate the current
   ''' number of columns not the ones that where there during last calculation...
   ''' </summary>
   Private Shared Sub ScrollContentPresenter_ActualWidthChanged(ByVal sender As Object, ByVal e As EventArgs)
      ' Get Listview Parent
      Dim parent As DependencyObject = VisualTreeHelper.GetParent(CType(sender, DependencyObject))
      Dim lv = TryCast(parent, ListView)

      ' The sender is the presenter inside the ListView template, so walk up until the owning
      ' ListView is found, and stop at the root.
      While parent IsNot Nothing AndAlso lv Is Nothing
         parent = VisualTreeHelper.GetParent(parent)
         lv = TryCast(parent, ListView)
      End While

      If lv Is Nothing Then Return

      If lv.IsLoaded Then SetColumnWidths(lv)
   End Sub
#End Region

#Region "Sizing Logic"
   ''' <summary>
   ''' Resizes the gridview columns in the listview based on
   ''' 1. The current view
   ''' 2. The current total width of the list view.
   ''' </summary>
   Private Shared Sub SetColumnWidths(ByVal view As ListView)
      Dim gv = TryCast(view.View, GridView)
      If gv Is Nothing Then Return

      Dim presenter = LocalVisualTreeHelper.FindVisualChild(Of ScrollContentPresenter)(view)
      ' The presenter width excludes the vertical scrollbar. The ListView width is used only when
      ' no presenter is found.
      Dim width As Double = If(presenter Is Nothing, view.ActualWidth, presenter.ActualWidth)

      ' Normal leaves every column width untouched.
      Select Case GetSizeMode(view)
         Case GridViewSizeMode.Normal
            Return
         Case GridViewSizeMode.Stretch
            SetStretchColumnWidths(view, gv, width)
         Case GridViewSizeMode.Proportional
            SetProportionalColumnWidths(gv, width)
      End Select
   End Sub

   ''' <summary>
   ''' Sets the widths of the columns which have a proportional size set
   ''' </summary>
   Private Shared Sub SetProportionalColumnWidths(ByVal gv As GridView, ByVal totalWidth As Double)
      ' (Adjust for Jitter Effect of Listview leading to ScroolBar Visibility Change when DataCount changes)
      Dim total As Double = totalWidth
      ' Columns without a proportion (NaN) keep their width, so their current widths are taken out
      ' first.
      Dim allocatedWidth As Double = gv.Columns.Where(Function(w) Double.IsNaN(GetProportionalSize(w))).sum(function(c) c.ActualWidth)

      ' Keeps 2% slack. Example: a width of 600 with one unset column of 100 gives 0.98 × 500 =
      ' 490 to share.
      total = 0.98 * (total - allocatedWidth)

      If total < 0 Then total = 0

      ' Handle positive proportions
      Dim proportionWidth As Double
      ' Zero counts as a positive proportion and gives a width of 0. Continuing the example, 0.4
      ' gives 196 and leaves 294.
      For Each gvcw In gv.Columns.Select(Function(c) New With {.c = c, .proportion = GetProportionalSize(c)}). _
         Where(Function(d) Not Double.IsNaN(d.proportion) AndAlso d.proportion >= 0)

         gvcw.c.Width = gvcw.proportion * total
         proportionWidth += gvcw.proportion * total
      Next

      ' Reduce the total by the width fo all the positive proportions
      total -= proportionWidth


      ' Proportions summing above 1 overdraw the space. The remainder is clamped, so negative
      ' columns get 0 rather than a negative width.
      If total < 0 Then total = 0

      ' Handle negative proportions
      Dim negativeColumns = gv.Columns.Select(Function(c) New With {.c = c, .proportion = GetProportionalSize(c)}). _
         Where(Function(d) Not Double.IsNaN(d.proportion) AndAlso d.proportion < 0). _
         Select(Function(d) d.c). _
         ToList

      If negativeColumns.Count > 0 Then
         For Each c In negativeColumns
            ' Equal split of what is left: 294 over two negative columns gives 147 each.
            c.Width = total / negativeColumns.Count
         Next
      End If
   End Sub

   ''' <summary>
   ''' Stretches the columns which have no explicity set widths. It does it such that all columns
   ''' stretched columns are the same width. The width calculated is:
   ''' ( Lv.ActualWidth - Sum(oter column widths) ) / Number of Stretched Columns
   ''' 
   ''' Only columns which do not currently have sizes set will be changed by this method.
   ''' </summary>
   Private Shared Sub SetStretchColumnWidths(ByVal view As ListView, ByVal gv As GridView, ByVal totalWidth As Double)
      ' Get any previously calced unsized columns. If they weren't already calc, do so now...
      ' they remove themselves from list when they are sized.
      Dim unsizedColumns = GetUnsizedColumns(view)
      Dim width As Double

      ' The list is built once and cached, because stretched columns get a real Width after the
      ' first pass and a fresh scan would then find none unsized.
      If unsizedColumns Is Nothing Then
         ' Not (Width >= 0) selects NaN (auto) widths as well as negative ones.
         unsizedColumns = New List(Of GridViewColumn)(gv.Columns.Where(Function(c) Not (c.Width >= 0)))
         SetUnsizedColumns(view, unsizedColumns)
      End If

      ' Get the size of the sized columns
      Dim allocatedWidth = gv.Columns.Where(Function(c) unsizedColumns.Contains(c) = False).sum(Function(c) c.ActualWidth)

      ' Set the columns to the width of the listview minus the width of the allocated columns
      ' divided equally between the columns yet to be sized.
      width = 0.98 * (totalWidth - allocatedWidth) / unsizedColumns.Count
      ' Example: a width of 600, sized columns of 200 and two unsized columns give 0.98 × 400 / 2
      ' = 196 each. With an empty list the division gives infinity or NaN, but the loop below then
      ' sets nothing.
      If width < 0 Then width = 0

      For Each column In unsizedColumns
         column.Width = width
      Next
   End Sub
#End Region
End Class
