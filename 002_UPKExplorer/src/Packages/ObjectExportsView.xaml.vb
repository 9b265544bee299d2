Namespace Packages
	''' <summary>
	''' Interaction logic for ObjectExportsView.xaml
	''' </summary>
	Public Partial Class ObjectExportsView
		''' <summary>
		''' Code-behind only loads the XAML markup.
		''' </summary>
		Public Sub New()
			InitializeComponent()
		End Sub
	End Class
End Namespace
