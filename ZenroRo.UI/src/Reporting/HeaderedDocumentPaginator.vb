Imports System
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media

Namespace Reporting
	''' <summary>
	''' Represents a paginator that adds header and footer to each page.
	''' </summary>
	Public Class HeaderedDocumentPaginator
		Inherits System.Windows.Documents.DocumentPaginator
		#Region "Fields"
		Private _basePaginator As DocumentPaginator
		Private _margin As Thickness
		Private _headerTemplate As DataTemplate
		Private _footerTemplate As DataTemplate
		#End Region

		''' <summary>
		''' Creates a new instance of <see cref="HeaderedDocumentPaginator"/>.
		''' </summary>
		''' <param name="base">The document paginator to be wrapped.</param>
		Public Sub New(base As DocumentPaginator)
			If base Is Nothing Then
				Throw New ArgumentNullException("base")
			End If
			_basePaginator = base
			' 96 device-independent units, one inch, on each side. The page size is still zero
			' here, so the base size is left unchanged.
			Me.Margin = New Thickness(96)
		End Sub

		''' <summary>
		''' Creates a new instance of <see cref="HeaderedDocumentPaginator"/>.
		''' </summary>
		''' <param name="base">The FlowDocument to be wrapped.</param>
		Public Sub New(base As FlowDocument)
			If base Is Nothing Then
				Throw New ArgumentNullException("base")
			End If
			_basePaginator = CType(base, IDocumentPaginatorSource).DocumentPaginator
			Me.Margin = New Thickness(96)
		End Sub

		''' <summary>
		''' Gets or sets the margin to use for the document.
		''' </summary>
		Public Property Margin() As Thickness
			Get
				Return _margin
			End Get
			Set(value As Thickness)
				' An equal value skips the recalculation of the base page size.
				If value = _margin Then
					Return
				End If
				_margin = value
				UpdateBasePageSize()
			End Set
		End Property

		''' <summary>
		''' Gets or sets the template used to create document headers.
		''' </summary>
		Public Property HeaderTemplate() As DataTemplate
			Get
				Return _headerTemplate
			End Get
			Set(value As DataTemplate)
				_headerTemplate = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the template used to create document footers.
		''' </summary>
		Public Property FooterTemplate() As DataTemplate
			Get
				Return _footerTemplate
			End Get
			Set(value As DataTemplate)
				_footerTemplate = value
			End Set
		End Property

		''' <summary>
		''' Provides inforamtion about a report before it is rendered.
		''' </summary>
		''' <param name="info">Report information.</param>
		''' <returns>Result of the preparation.</returns>
		Private Function OnPrepare(info As ReportInfo) As ReportInfo
			Dim args As New ReportEventArgs(info)
			' Handlers may replace args.Info; whatever it holds after they run is used.
			RaiseEvent Prepare(Me, args)
			Return args.Info
		End Function

		''' <summary>
		''' Occurs before the report is rendered.
		''' </summary>
		Public Event Prepare As EventHandler(Of ReportEventArgs)

		''' <summary>
		''' Gets a value that determines whether the page count is valid.
		''' </summary>
		Public Overrides ReadOnly Property IsPageCountValid() As Boolean
			Get
				Return _basePaginator.IsPageCountValid
			End Get
		End Property

		''' <summary>
		''' Gets the number of pages currently known to exist.
		''' </summary>
		Public Overrides ReadOnly Property PageCount() As Integer
			Get
				' Header and footer never add pages, so the count is the base count.
				Return _basePaginator.PageCount
			End Get
		End Property

		Private _pageSize As Size
		''' <summary>
		''' Gets or sets the desired size of the page.
		''' </summary>
		Public Overrides Property PageSize() As System.Windows.Size
			Get
				Return _pageSize
			End Get
			Set(value As System.Windows.Size)
				If value = _pageSize Then
					Return
				End If
				_pageSize = value
				UpdateBasePageSize()
			End Set
		End Property

		''' <summary>
		''' Gets the source that is being paginated.
		''' </summary>
		Public Overrides ReadOnly Property Source() As IDocumentPaginatorSource
			Get
				Return _basePaginator.Source
			End Get
		End Property

		Private _headerFooterInfo As ReportInfo
		''' <summary>
		''' Gets the document page that contains the desired document content.
		''' </summary>
		''' <param name="pageNumber">Desired page number.</param>
		''' <returns>Result of the call.</returns>
		Public Overrides Function GetPage(pageNumber As Integer) As DocumentPage
			' Page 0, or whichever page is requested first, creates _headerFooterInfo. The date is
			' captured then, so every page shows the same time.
			If pageNumber = 0 OrElse _headerFooterInfo Is Nothing Then
				If Not _basePaginator.IsPageCountValid Then
					_basePaginator.ComputePageCount()
				End If

				_headerFooterInfo = OnPrepare(New ReportInfo(1, PageCount, DateTime.Now))
			End If

			' Page numbers in the info are one-based: GetPage(0) gives page 1.
			Dim info = _headerFooterInfo.Copy(pageNumber + 1)

			Dim container As New ContainerVisual()
			' For an 816 by 1056 page with the default margin, the header is 624 by 96 at (96, 0),
			' and the footer is 624 by 96 at (96, 960).
			container.Children.Add(GetTemplateVisual(HeaderTemplate, info, New Rect(Me.Margin.Left, 0, PageSize.Width - Me.Margin.Left - Me.Margin.Right, Me.Margin.Top)))
			Dim page As DocumentPage = _basePaginator.GetPage(pageNumber)
			' The base page was laid out at the reduced size, so it is shifted by the left and top
			' margins.
			container.Children.Add(AlignVisual(page.Visual, Me.Margin.Left, Me.Margin.Top))
			container.Children.Add(GetTemplateVisual(FooterTemplate, info, New Rect(Me.Margin.Left, PageSize.Height - Me.Margin.Bottom, PageSize.Width - Me.Margin.Left - Me.Margin.Right, Me.Margin.Bottom)))

			Return New DocumentPage(container, PageSize, page.BleedBox, page.ContentBox)
		End Function

		''' <summary>
		''' Updates the size of the base paginator.
		''' </summary>
		Private Sub UpdateBasePageSize()
			' For an 816 by 1056 page with 96 margins the base size is 624 by 864. A result that
			' is not positive in both dimensions leaves the base size unchanged.
			Dim actualWidth As Double = _pageSize.Width - _margin.Left - _margin.Right
			Dim actualHeight As Double = _pageSize.Height - _margin.Top - _margin.Bottom

			If actualHeight > 0 AndAlso actualWidth > 0 Then
				_basePaginator.PageSize = New Size(actualWidth, actualHeight)
			End If
		End Sub

		''' <summary>
		''' Gets a visual containing the content of the template provided.
		''' </summary>
		Private Shared Function GetTemplateVisual(template As DataTemplate, dataContext As ReportInfo, target As Rect) As Visual
			Dim section As New BindableSection()
			' DataContext must be set before Template, because GenerateContent copies the context
			' when the template changes.
			section.DataContext = dataContext
			section.Template = template

			Dim doc As New FlowDocument()
			doc.Style = dataContext.DocumentStyle
			' A column width equal to the target width keeps the header or footer in a single
			' column.
			doc.ColumnWidth = target.Width
			doc.Blocks.Add(section)
			Dim paginator = CType(doc, IDocumentPaginatorSource).DocumentPaginator
			paginator.PageSize = target.Size

			' Only the first page is drawn, so text taller than the target is dropped.
			Return AlignVisual(paginator.GetPage(0).Visual, target.Left, target.Top)
		End Function

		Private Shared Function AlignVisual(visual As Visual, left As Double, top As Double) As Visual
			Dim v As New ContainerVisual()
			v.Transform = New TranslateTransform(left, top)
			v.Children.Add(visual)
			Return v
		End Function
	End Class
End Namespace
