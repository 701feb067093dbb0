Imports System
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports System.Xml
Imports System.Xml.Linq

Namespace Reporting
	''' <summary>
	''' Represents a report based on a <see cref="FlowDocument"/> with optional header, footer and modifier.
	''' </summary>
	Public Class FlowDocumentReport
		Implements IDocumentPaginatorSource

		#Region "Fields"

		''' <summary>
		''' Stores report content.
		''' </summary>
		Private _header As DataTemplate
		Private _footer As DataTemplate
		Private _content As FlowDocument
		Private _style As Style
		#End Region

		#Region "Public methods"
		''' <summary>
		''' Sets the <see cref="FrameworkContentElement.DataContext"/> of the content of the report.
		''' </summary>
		''' <param name="dataContext">The object used as the data context.</param>
		Public Sub SetContentDataContext(dataContext As Object)
			If _content Is Nothing Then
				' Load must be called first, because the content is created there.
				Throw New InvalidOperationException("DataContext cannot be set before loading a document.")
			End If
			_content.DataContext = dataContext
			' Clears the ancestor bindings inside the content so its elements inherit this
			' context.
			FrameworkContentTemplateHelper.UnfixupDataContext(_content)
		End Sub

		''' <summary>
		''' Loads a file into this instance.
		''' </summary>
		''' <param name="fileName">The name of the file to load.</param>
		Public Sub Load(fileName As String)
			If fileName Is Nothing Then
				Throw New ArgumentNullException("fileName")
			End If
			' Unlike the stream overload, no predefined prefixes apply here, so the file must
			' declare the namespaces it uses.
			Parse(XElement.Load(fileName, LoadOptions.PreserveWhitespace Or LoadOptions.SetLineInfo))
		End Sub

		''' <summary>
		''' Loads a stream into this instance.
		''' </summary>
		''' <param name="stream">The stream that provides the document being loaded.</param>
		Public Sub Load(stream As Stream)
			If stream Is Nothing Then
				Throw New ArgumentNullException("stream")
			End If

			' Only the built-in prefixes apply while reading. Prefixes from AdditionalNamespaces
			' are known only after reading, so the document must declare them itself.
			Using reader As XmlReader = XmlReader.Create(stream, New XmlReaderSettings(), ParserContext.ToXmlParserContext(PrepareContext(Nothing)))
				Load(reader)
			End Using
		End Sub

		''' <summary>
		''' Loads data using a XmlReader.
		''' </summary>
		''' <param name="reader">The XmlReader that provides the document being loaded.</param>
		Public Sub Load(reader As XmlReader)
			If reader Is Nothing Then
				Throw New ArgumentNullException("reader")
			End If

			' Loads a document, but keeps line information.
			Dim xmlDocument As New XmlDocument()
			xmlDocument.Load(reader)

			Parse(XElement.Parse(xmlDocument.OuterXml, LoadOptions.PreserveWhitespace Or LoadOptions.SetLineInfo))
		End Sub

		#End Region

		#Region "Implementation"

		''' <summary>
		''' Parses an XElement representing the report.
		''' </summary>
		''' <param name="report">XElement to parse.</param>
		Private Sub Parse(report As XElement)
			' Part elements in any other namespace are not found and are treated as absent.
			Dim ns As XNamespace = XNamespace.[Get]("http://schemas.microsoft.com/winfx/2006/xaml/presentation")

			Dim additionalNamespaces As XName = ns.GetName("AdditionalNamespaces")
			Dim namespaceDeclaration As XName = ns.GetName("Namespace")
			Dim headerName As XName = ns.GetName("Header")
			Dim footerName As XName = ns.GetName("Footer")
			Dim styleName As XName = ns.GetName("Style")
			Dim contentName As XName = ns.GetName("Content")

			Dim context As ParserContext = PrepareContext(report.Elements(additionalNamespaces).Elements(namespaceDeclaration))
			' Only the first element of each kind is used. A missing part, or one whose child is
			' not of the expected type, gives Nothing without an error.
			_header = TryCast(ParseChildElement(report.Elements(headerName).FirstOrDefault(), context), DataTemplate)
			_footer = TryCast(ParseChildElement(report.Elements(footerName).FirstOrDefault(), context), DataTemplate)
			_style = TryCast(ParseChildElement(report.Elements(styleName).FirstOrDefault(), context), Style)
			Dim content As Object = ParseChildElement(report.Elements(contentName).FirstOrDefault(), context)

			_content = TryCast(content, FlowDocument)

			' Content may be a FlowDocument or a single Block; anything else, or no content, gives
			' an empty document.
			If _content Is Nothing Then
				_content = New FlowDocument()
				Dim block As Block = TryCast(content, Block)
				If block IsNot Nothing Then
					_content.Blocks.Add(block)
				End If
			End If

			' The same style also reaches the header and footer through PrepareReport.
			If _style IsNot Nothing Then
				_content.Style = _style
			End If
		End Sub

		''' <summary>
		''' Prepares the context used to parse the report.
		''' </summary>
		''' <param name="namespaces">An enumeration of additional namespace definitions.</param>
		''' <returns>A loaded <see cref="ParserContext"/> instance.</returns>
		Private Shared Function PrepareContext(namespaces As IEnumerable(Of XElement)) As ParserContext
			Dim context As New ParserContext()

			' Add default mapping for presentation namespace, don't write "xmlns=" in the root element.
			context.XmlnsDictionary.Add("", "http://schemas.microsoft.com/winfx/2006/xaml/presentation")

			' Add x: namespace mapping so that xaml files could use x:Name or x:Key attributes.
			context.XmlnsDictionary.Add("x", "http://schemas.microsoft.com/winfx/2006/xaml")

			context.XamlTypeMapper = XamlTypeMapper.DefaultMapper

			' Add mapping for the eur namespace so that it is possible to use for example <Header/> without writing
			' the namespace explicitly. The mapping is added at the end of the processing instructions so that it's the
			' mapping that is used for writing xmlns definitions.
			Dim reportType As Type = GetType(FlowDocumentReport)
			AddClrNamespace(context, "eur", reportType.Namespace, reportType.Assembly.GetName().Name)
			' Add mapping for the sys namespace so that it is possible to use for example <sys:String/> type directly
			' without writing the xmlns explicitly. The mapping is added at the end of the processing instructions so that
			' it's the mapping which is used for writing xmlns definitions.
			AddClrNamespace(context, "sys", "System", "mscorlib")

			If namespaces IsNot Nothing Then
				' Namespaces defined in the template, added later than the default ones so that the redefinitions
				' are also added to the end of the translation array.
				For Each element As XElement In namespaces
					' Attributes are read by their unqualified names prefix, namespace and
					' assembly.
					AddClrNamespace(context, element.@<prefix>, element.@<namespace>, element.@<assembly>)
				Next
			End If

			Return context
		End Function

		''' <summary>
		''' Adds a namespace mapping of the format http://schemas.zenroro.com/clrnamespace/... to the parser context.
		''' </summary>
		''' <param name="context">Context instance.</param>
		''' <param name="prefix">Prefix used.</param>
		''' <param name="namespace">Clr namespace.</param>
		''' <param name="assembly">Name of the assembly containing the namespace.</param>
		Private Shared Sub AddClrNamespace(context As ParserContext, prefix As String, [namespace] As String, assembly As String)
			' The assembly name comes before the CLR namespace. For sys that is mscorlib, then
			' System, appended to the fixed prefix.
			Dim ns As String = String.Format(CultureInfo.InvariantCulture, "http://schemas.zenroro.com/clrnamespace/{0}/{1}", assembly, [namespace])
			' The processing instruction makes the generated namespace resolve to the CLR
			' namespace, and the prefix is then bound to it.
			context.XamlTypeMapper.AddMappingProcessingInstruction(ns, [namespace], assembly)
			context.XmlnsDictionary.Add(prefix, ns)
		End Sub

		Private Shared Function ParseChildElement(element As XElement, context As ParserContext) As Object
			If element Is Nothing Then
				Return Nothing
			End If

			' The part element is only a wrapper: its first child element is parsed and any
			' further children are ignored.
			element = element.Elements().FirstOrDefault()

			If element Is Nothing Then
				Return Nothing
			End If

			If context Is Nothing Then
				Throw New ArgumentNullException("context")
			End If

			Return XamlReader.Parse(element.ToString(), context)
		End Function

		''' <summary>
		''' Returns a DocumentPaginator based on the current state.
		''' </summary>
		''' <returns>A document paginator that breaks the content into pages with respect to page size and provided
		''' header and footer.</returns>
		Public ReadOnly Property DocumentPaginator() As System.Windows.Documents.DocumentPaginator Implements IDocumentPaginatorSource.DocumentPaginator
			Get
				' Each access creates a new wrapper around the same content, with the default
				' margin and no page size set.
				Dim paginator = New HeaderedDocumentPaginator(_content)
				paginator.HeaderTemplate = _header
				paginator.FooterTemplate = _footer
				AddHandler paginator.Prepare, AddressOf PrepareReport
				Return paginator
			End Get
		End Property

		''' <summary>
		''' Prepares the data for the report.
		''' </summary>
		''' <param name="sender">The events sender.</param>
		''' <param name="e">The events parameters.</param>
		Private Sub PrepareReport(sender As Object, e As ReportEventArgs)
			' Runs when page 0 is requested, so every page uses the current style.
			e.Info.DocumentStyle = _style
		End Sub
		#End Region
	End Class
End Namespace
