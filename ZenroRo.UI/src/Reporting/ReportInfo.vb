Imports System.Windows

Namespace Reporting
	''' <summary>
	''' The data context of a report's header and footer: page number (one-based), page count,
	''' the time the report was prepared and the document style.
	''' </summary>
	Public Class ReportInfo
		Public Sub New(pageNumber As Integer, pageCount As Integer, reportDate As DateTime)
			_pageNumber = pageNumber
			_pageCount = pageCount
			_reportDate = reportDate
		End Sub

		Private _pageNumber As Integer
		Public ReadOnly Property PageNumber() As Integer
			Get
				Return _pageNumber
			End Get
		End Property

		Private _pageCount As Integer
		Public ReadOnly Property PageCount() As Integer
			Get
				Return _pageCount
			End Get
		End Property

		Private _reportDate As DateTime
		Public ReadOnly Property ReportDate() As DateTime
			Get
				Return _reportDate
			End Get
		End Property

		Private _documentStyle As Style
		Public Property DocumentStyle() As Style
			Get
				Return _documentStyle
			End Get
			Set(value As Style)
				_documentStyle = value
			End Set
		End Property

		''' <summary>
		''' The same information for another page.
		''' </summary>
		Public Function Copy(pageNumber As Integer) As ReportInfo
			Return New ReportInfo(pageNumber, _pageCount, _reportDate) With {.DocumentStyle = _documentStyle}
		End Function
	End Class

	Public Class ReportEventArgs
		Inherits EventArgs

		Public Sub New(info As ReportInfo)
			_info = info
		End Sub

		Private _info As ReportInfo
		Public Property Info() As ReportInfo
			Get
				Return _info
			End Get
			Set(value As ReportInfo)
				_info = value
			End Set
		End Property
	End Class
End Namespace
