Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Globalization
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

''' <summary>
''' LabeledGridView is a GridView which injects a row label to its results.
''' The injected row label defaults to the row number, unless one or two
''' properties are set:
''' LabelPrefix:The row labels are calculated as LabelPrefix + row number.
''' LabelGenerator:For ultimate flexibility, if LabelPrefix is not set, then 
'''                LabelGenerator is called to generate a value for the label.
'''                One caveat is that while DataSource has
'''                filtered/sorted element, the generator is going to produce the 
'''                same value for the same visible element, not the "underlying"
'''                item.
'''                Note: virtualization has not been thought through so it might
'''                      have scroll issues associated with it. If you need virtualization,
'''                      fill out the class to support it better.
''' 
''' </summary>
Public Class LabeledGridView
   Inherits GridView

   ''' <summary>
   ''' A prefix for the labelling. If set it will be used a label rather than a generated value
   ''' </summary>
   Public Shared ReadOnly LabelPrefixProperty As DependencyProperty = DependencyProperty.Register("LabelPrefix", GetType(String), GetType(LabeledGridView),
                                                             New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsArrange Or FrameworkPropertyMetadataOptions.AffectsRender,
                                                                AddressOf UpdateViewLabels))

   Public Property LabelPrefix As String
      Get
         Return CStr(GetValue(LabelPrefixProperty))
      End Get
      Set(ByVal value As String)
         SetValue(LabelPrefixProperty, value)
      End Set
   End Property

   ''' <summary>
   ''' Delegate function to generate a label for the ListView content
   ''' The function takes two parameters.
   ''' Parameter 1: ListViewItem for which a label is being produced.
   ''' Parameter 2: Int32, the index of the ListViewItem that is being labeled.
   ''' </summary>
   Public Shared ReadOnly LabelGeneratorProperty As DependencyProperty = DependencyProperty.Register("LabelGenerator", GetType(Func(Of ListViewItem, Integer, String)), GetType(LabeledGridView),
                                                                New FrameworkPropertyMetadata(CType(Nothing, Func(Of ListViewItem, Integer, String)), FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsArrange Or FrameworkPropertyMetadataOptions.AffectsRender, _
                                                                AddressOf UpdateViewLabels))

   Public Property LabelGenerator As Func(Of ListViewItem, Integer, String)
      Get
         Return CType(GetValue(LabelGeneratorProperty), Func(Of ListViewItem, Integer, String))
      End Get
      Set(ByVal value As Func(Of ListViewItem, Integer, String))
         SetValue(LabelGeneratorProperty, value)
      End Set
   End Property

   ''' <summary>
   ''' Runs when LabelPrefix or LabelGenerator changes, and relabels every tracked container.
   ''' </summary>
   Private Shared Sub UpdateViewLabels(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
      If d Is Nothing Then Return

      Dim lv = TryCast(d, LabeledGridView)
      If lv Is Nothing Then Return

      lv.UpdateLabels()
   End Sub


   ''' <summary>
   ''' Labels use the container's zero-based index, so the first row gets "0", or LabelPrefix
   ''' followed by 0. A non-empty prefix wins over the generator.
   ''' </summary>
   Private Function CalculateLabel(ByVal item As ListViewItem) As String
      ' Can throw exception?
      Dim view As ItemsControl = ItemsControl.ItemsControlFromItemContainer(item)

      Dim idx As Integer = view.ItemContainerGenerator.IndexFromContainer(item)

      If Not String.IsNullOrEmpty(LabelPrefix) Then
         Return LabelPrefix & idx.ToString(CultureInfo.CurrentCulture)
      ElseIf LabelGenerator IsNot Nothing Then
         Return LabelGenerator.Invoke(item, idx)
      End If

      Return idx.ToString(CultureInfo.CurrentCulture)
   End Function

   ''' <summary>
   ''' Update the labels in the current view
   ''' (Will remove any missing items also)
   ''' </summary>
   ''' <remarks>Time on this event is proportional to ListViewItem in the view</remarks>
   Private Sub UpdateLabels()
      ' Make a list of items which have been removed from the ListView
      ' and should be purged from the current view.
      Dim missingItems As New List(Of ListViewItem)
      ' Containers no longer attached to an items control are collected and removed afterwards,
      ' since a Dictionary cannot be changed while it is enumerated.
      For Each kv In itemContents
         If ItemsControl.ItemsControlFromItemContainer(kv.Key) IsNot Nothing Then
            kv.Value.Label = CalculateLabel(kv.Key)
         Else
            missingItems.Add(kv.Key)
         End If
      Next

      ' Remove missing items
      For idx As Integer = 0 To missingItems.Count - 1
         ReleaseValue(itemContents(missingItems(idx)))
         itemContents.Remove(missingItems(idx))
      Next
   End Sub

   ''' <summary>
   ''' Handle when values are changed by user or programatically.
   ''' This allows us to update PropertyChangedEvent listeneres
   ''' </summary>
   Private Sub ValueChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
      Dim lv As LabeledValue = TryCast(sender, LabeledValue)
      If e.PropertyName = "Value" Then
         ' Wrappers no longer in orderedItems are ignored. The index written back is taken from
         ' the row's container further below.
         Dim idx As Integer = orderedItems.FindIndex(Function(lv2) lv2 Is lv)

         If idx < 0 Then Return

         ' This should really be handled differently, but I don't feel like creating a mapping
         ' between listviewitem to object, etc.
         If itemContents.ContainsValue(lv) Then
            ' FirstOrDefault on a KeyValuePair yields a pair whose Key is Nothing when nothing
            ' matches, hence the check below.
            Dim lvi As ListViewItem = itemContents.Where(Function(kv) kv.Value Is lv).FirstOrDefault.Key
            If lvi Is Nothing Then Return

            Dim itemGroup As ItemsControl = ItemsControl.ItemsControlFromItemContainer(lvi)
            If itemGroup Is Nothing OrElse itemGroup.ItemsSource Is Nothing Then Return

            idx = itemGroup.ItemContainerGenerator.IndexFromContainer(lvi)
            Dim sourceList As IList = TryCast(itemGroup.ItemsSource, IList)
            If sourceList IsNot Nothing AndAlso (itemGroup.Items.SortDescriptions.Count > 0 OrElse itemGroup.Items.Filter IsNot Nothing) Then
               idx = sourceList.IndexOf(itemGroup.ItemContainerGenerator.ItemFromContainer(lvi))
            End If
            If idx < 0 Then Return

            ' Only arrays and generic collections implementing IList(Of T) are written back, and
            ' other sources keep their old value. Convert.ChangeType throws when the value cannot
            ' be converted to the element type.
            Dim t As Type = itemGroup.ItemsSource.GetType
            If t.IsArray Then
               Dim newItem As Object = Convert.ChangeType(lv.Value, t.GetElementType, CultureInfo.CurrentCulture)
               CType(itemGroup.ItemsSource, System.Array).SetValue(newItem, idx)
            ElseIf t.IsGenericType Then
               Dim collection As ICollection = TryCast(itemGroup.ItemsSource, ICollection)
               If collection IsNot Nothing Then
                  ' Indexes past the end of the collection are skipped.
                  If idx < collection.Count Then
                     For Each typeArgument In t.GetGenericArguments()
                        Dim listType As Type = GetType(IList(Of )).MakeGenericType(typeArgument)

                        If listType.IsAssignableFrom(t) Then
                           Dim newItem As Object = Convert.ChangeType(lv.Value, typeArgument, CultureInfo.CurrentCulture)
                           Dim list As IList = TryCast(itemGroup.ItemsSource, IList)
                           list(idx) = newItem
                           Exit For
                        End If
                     Next
                  End If
               End If
            End If
         End If

      End If
   End Sub

   Protected Overrides Sub PrepareItem(ByVal item As ListViewItem)
      ' Wrapping happens once. Containers whose DataContext is already a LabeledValue, or is
      ' Nothing, pass through unchanged.
      If item.DataContext IsNot Nothing AndAlso item.DataContext.GetType IsNot GetType(LabeledValue) Then
         ' The DataContext of an item has not been set, so set it and calculate the next id for it.
         Dim lv As New LabeledValue(CalculateLabel(item), item.DataContext)
         item.DataContext = lv
         ' Content is set to the wrapper as well, so cell bindings see Label and Value rather than
         ' the raw item.
         item.Content = lv
         AddHandler lv.PropertyChanged, AddressOf ValueChanged
         orderedItems.Add(lv)

         ' A reused container replaces its old mapping instead of throwing on a duplicate key.
         If itemContents.ContainsKey(item) Then
            ReleaseValue(itemContents(item))
            itemContents(item) = lv
         Else
            itemContents.Add(item, lv)
         End If
      End If

      MyBase.PrepareItem(item)
      ScheduleLabelUpdate()

   End Sub

   Protected Overrides Sub ClearItem(ByVal item As ListViewItem)
      Dim lv As LabeledValue = Nothing
      If itemContents.TryGetValue(item, lv) Then
         ReleaseValue(lv)
         itemContents.Remove(item)
      End If
      MyBase.ClearItem(item)
      ScheduleLabelUpdate()
   End Sub

   Private Sub ReleaseValue(ByVal lv As LabeledValue)
      RemoveHandler lv.PropertyChanged, AddressOf ValueChanged
      orderedItems.Remove(lv)
   End Sub

   Private Sub ScheduleLabelUpdate()
      If labelsPending Then Return
      labelsPending = True
      Dispatcher.BeginInvoke(DispatcherPriority.Background, New Action(AddressOf RunPendingLabelUpdate))
   End Sub

   Private Sub RunPendingLabelUpdate()
      labelsPending = False
      UpdateLabels()
   End Sub

   Private labelsPending As Boolean

   ''' <summary>
   ''' Maps each container to its wrapper. Entries are pruned in ClearItem and UpdateLabels.
   ''' </summary>
   Private itemContents As New Dictionary(Of ListViewItem, LabeledValue)
   ''' <summary>
   ''' Wrappers are removed from it when their container is cleared or re-wrapped.
   ''' </summary>
   Private orderedItems As New List(Of LabeledValue)

   ''' <summary>
   ''' Wraps one data item with its row label and raises PropertyChanged, so edits can be written
   ''' back to the source.
   ''' </summary>
   Private Class LabeledValue
      Implements INotifyPropertyChanged

      Private _label As String
      Private _value As Object

      Public Sub New(ByVal label As String, ByVal value As Object)
         _label = label
         _value = value
      End Sub

      Public Property Label As String
         Get
            Return _label
         End Get
         Set(ByVal value As String)
            ' VB string comparison treats Nothing and an empty string as equal, so switching
            ' between them raises no event.
            If value = _label Then Return
            _label = value
            OnPropertyChanged("Label")
         End Set
      End Property

      Public Property Value As Object
         Get
            Return _value
         End Get
         Set(ByVal value As Object)
            ' Reference comparison, so a newly boxed value type that is equal in value still
            ' raises the change.
            If _value Is value Then Return
            _value = value
            OnPropertyChanged("Value")
         End Set
      End Property

      Protected Sub OnPropertyChanged(ByVal propertyName As String)
         RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
      End Sub

      Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
   End Class
End Class
