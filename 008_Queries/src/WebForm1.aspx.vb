' Fills a DataGrid from a DataService kept in application state under "DataLibrary", showing all
' products, the result for the search text, or the result for a category number. Each click
' handler reads the shared instance, creates one if none is stored, and then binds the grid to one
' of its members.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports VBDataLibrary
Public Class WebForm1
	Inherits System.Web.UI.Page

	Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
	Protected WithEvents categoryButton As System.Web.UI.WebControls.Button
	Protected WithEvents ViewAllProducts As System.Web.UI.WebControls.Button
	Protected WithEvents SearchBox As System.Web.UI.WebControls.TextBox
	Protected WithEvents Label1 As System.Web.UI.WebControls.Label
	Protected WithEvents Label2 As System.Web.UI.WebControls.Label
	Protected WithEvents SelectedCategory As System.Web.UI.WebControls.TextBox
	Protected WithEvents Button2 As System.Web.UI.WebControls.Button

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'Put user code to initialize the page here
	End Sub

	Private Sub ViewAllProducts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewAllProducts.Click

		' DirectCast of a missing entry gives Nothing, which the check below turns into a new
		' DataService.
		Dim myData As DataService = DirectCast(Application.Get("DataLibrary"),DataService)

		If (myData Is Nothing) Then
			myData = New DataService
		End If

		Application.Set("DataLibrary", myData)

		'bind the grid
		DataGrid1.DataSource = myData.allProducts
		DataGrid1.DataBind()

	End Sub

	''' <summary>
	''' Uses the same fetch-or-create steps as ViewAllProducts_Click, then indexes the DataService
	''' with the raw search text.
	''' </summary>
	Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
		Dim myData As DataService = DirectCast(Application.Get("DataLibrary"),DataService)

		If (myData Is Nothing) Then
			myData = New DataService
		End If

		Application.Set("DataLibrary", myData)

		'bind the grid
		DataGrid1.DataSource = myData(SearchBox.Text)
		DataGrid1.DataBind()
	End Sub

	Private Sub categoryButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles categoryButton.Click

		Dim id As Integer
		Dim myData As DataService = DirectCast(Application.Get("DataLibrary"), DataService)

		If (myData Is Nothing) Then
			myData = New DataService
			' Unlike the other handlers, the instance is stored only when it has just been
			' created.
			Application.Set("DataLibrary", myData)
		End If

		' Integer.Parse throws on empty or non-numeric text, so "abc" becomes "abc is invalid" in
		' the box and the grid is not rebound.
		Try
			id = Integer.Parse(SelectedCategory.Text)
		Catch
			SelectedCategory.Text = SelectedCategory.Text & " is invalid"
			Return
		End Try

		'bind the grid
		DataGrid1.DataSource = myData(id)
		DataGrid1.DataBind()

	End Sub

End Class
