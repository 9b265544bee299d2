Namespace Packages
	''' <summary>
	''' Interaction logic for ObjectImportsView.xaml
	''' </summary>
	Public Partial Class ObjectImportsView
		''' <summary>
		''' Code-behind only loads the XAML markup.
		''' </summary>
		Public Sub New()
			InitializeComponent()
		End Sub
	End Class
End Namespace
