' Windows form that opens a single OleDb connection when it loads and, on each button click, runs
' a data-shaping command (SHAPE ... APPEND ... RELATE) and writes the hierarchical result into the
' results text box. Each handler reads the parent rows and casts a chapter column on the current
' row to an OleDbDataReader holding only the related child rows, descending one level per nested
' loop. All handlers share OleDbConnection1, which Form1_Load opens and nothing here closes. Child
' readers are closed innermost first before the next outer Read.
Imports System.Data.OleDb

Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

	''' <summary>
	''' Informational messages the provider raises on the connection arrive here and are discarded.
	''' </summary>
	Private Sub OleDbConnection1_InfoMessage(ByVal sender As Object, ByVal e As System.Data.OleDb.OleDbInfoMessageEventArgs) Handles OleDbConnection1.InfoMessage

	End Sub

	Private Sub butSimple_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSimple.Click
		Dim oCmd As New OleDbCommand
		Dim rdSrc As OleDbDataReader
		Dim rdDetail As OleDbDataReader

		Dim strResults As String

		txtResults.Clear()
		Try
			' Generate a simple shaped result set
			oCmd.Connection = OleDbConnection1

			' RELATE matches each order's CustomerID to the customer's, and the matching orders
			' are exposed on each customer row as the chapter column rsOrd.
			oCmd.CommandText = "SHAPE  " & _
				"{SELECT CustomerID, CompanyName FROM Customers ORDER BY CompanyName} " & _
				"APPEND ({SELECT OrderId, OrderDate, CustomerID FROM Orders} " & _
				"AS rsOrd RELATE CustomerID to CustomerID)"
			rdSrc = oCmd.ExecuteReader
			While rdSrc.Read
				strResults = "Customer #" & rdSrc("CustomerID") & "-" & _
					rdSrc("CompanyName") & " Orders" & vbCrLf
				txtResults.AppendText(strResults)
				' The rsOrd value is a nested reader over only the current customer's orders; it
				' is read to the end and closed before the outer reader advances.
				rdDetail = CType(rdSrc("rsOrd"), OleDbDataReader)
				While rdDetail.Read
					strResults = "  " & rdDetail("OrderId") & " on " & _
						rdDetail("OrderDate") & vbCrLf
					txtResults.AppendText(strResults)
				End While
				rdDetail.Close()
			End While
			rdSrc.Close()
			' Clearing the variables after the normal closes lets the Finally block skip readers
			' that are already closed.
			rdSrc = Nothing
			rdDetail = Nothing
			oCmd.Dispose()

		Catch theException As Exception
			MsgBox("Got exception " & theException.ToString & _
					" from " & theException.Source)
		Finally
			' Readers that an exception left open would block the shared connection for every later view.
			If Not rdDetail Is Nothing Then rdDetail.Close()
			If Not rdSrc Is Nothing Then rdSrc.Close()
		End Try

	End Sub

	Private Sub butAggregate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butAggregate.Click
		Dim oCmd As New OleDbCommand
		Dim rdSrc As OleDbDataReader
		Dim rdDetail As OleDbDataReader
		Dim rdMaster As OleDbDataReader

		Dim strResults As String

		txtResults.Clear()
		Try
			' Generate an aggregated shaped result set
			oCmd.Connection = OleDbConnection1

			' Two levels of nesting: the inner SHAPE attaches order details to each order as rsDet
			' and adds OrdAmt, the sum of ExtPrice over those details. For example, lines of 2 x
			' 10 and 3 x 5 give ExtPrice values of 20 and 15, so OrdAmt is 35. The outer SHAPE
			' then attaches these orders to each customer as rsOrd.
			oCmd.CommandText = "SHAPE  {SELECT CustomerID, CompanyName FROM Customers ORDER BY CompanyName} " & _
				"APPEND (" & _
				"(SHAPE {SELECT OrderId, OrderDate, CustomerID FROM Orders} " & _
				"APPEND ({SELECT OrderId, ProductId, UnitPrice, Quantity, UnitPrice*Quantity " & _
					"AS ExtPrice FROM [Order Details]}  RELATE OrderId to OrderId) " & _
				"AS rsDet, " & _
				"SUM(rsDet.ExtPrice) As OrdAmt) " & _
				"RELATE CustomerID to CustomerID) AS rsOrd"
			rdSrc = oCmd.ExecuteReader
			While rdSrc.Read
				strResults = "Customer #" & rdSrc("CustomerID") & "-" & _
					rdSrc("CompanyName") & " Orders" & vbCrLf
				txtResults.AppendText(strResults)
				rdMaster = CType(rdSrc("rsOrd"), OleDbDataReader)
				While rdMaster.Read
					strResults = "  " & rdMaster("OrderId") & " on " & _
						rdMaster("OrderDate") & " for " & rdMaster("OrdAmt") & ":" & vbCrLf
					txtResults.AppendText(strResults)
					' rsDet comes from the current order row, so it covers only that order's
					' detail lines.
					rdDetail = CType(rdMaster("rsDet"), OleDbDataReader)
					While rdDetail.Read
						strResults = "    Product " & rdDetail("ProductId") & _
							" Qty " & rdDetail("Quantity") & " Unit Price $" & _
							rdDetail("UnitPrice") & vbCrLf
						txtResults.AppendText(strResults)
					End While
					' The innermost reader is closed first, then the order reader, and then the
					' customer reader.
					rdDetail.Close()
				End While
				rdMaster.Close()
			End While
			rdSrc.Close()
			rdSrc = Nothing
			rdMaster = Nothing
			rdDetail = Nothing
			oCmd.Dispose()

		Catch theException As Exception
			MsgBox("Got exception " & theException.ToString & _
					" from " & theException.Source)
		Finally
			If Not rdDetail Is Nothing Then rdDetail.Close()
			If Not rdMaster Is Nothing Then rdMaster.Close()
			If Not rdSrc Is Nothing Then rdSrc.Close()
		End Try

	End Sub

	Private Sub butParameter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butParameter.Click
		Dim oCmd As New OleDbCommand
		Dim rdSrc As OleDbDataReader
		Dim rdDetail As OleDbDataReader
		Dim rdMaster As OleDbDataReader
		Dim parmOrder As New OleDbParameter
		Dim strResults As String

		txtResults.Clear()
		Try
			' Generate an aggregated shaped result set
			oCmd.Connection = OleDbConnection1

			' Same shape as the aggregate query, except the orders query has a ? marker. Customers
			' stay unfiltered, so every customer heading is still printed, but only orders whose
			' CustomerId equals the bound value can be related beneath one.
			oCmd.CommandText = "SHAPE  {SELECT CustomerID, CompanyName FROM Customers ORDER BY CompanyName} " & _
				"APPEND (" & _
				"(SHAPE {SELECT OrderId, OrderDate, CustomerID FROM Orders WHERE CustomerId = ?} " & _
				"APPEND ({SELECT OrderId, ProductId, UnitPrice, Quantity, UnitPrice*Quantity " & _
					"AS ExtPrice FROM [Order Details]}  RELATE OrderId to OrderId) " & _
				"AS rsDet, " & _
				"SUM(rsDet.ExtPrice) As OrdAmt) " & _
				"RELATE CustomerID to CustomerID) AS rsOrd"
			' OleDb binds ? markers by position, so this single parameter fills the only marker
			' whatever its name.
			parmOrder.ParameterName = "PARAMETER 0"
			parmOrder.Value = "ALFKI"
			' A fixed Char of size 5 matches the five-character key being bound.
			parmOrder.OleDbType = OleDbType.Char
			parmOrder.Size = 5
			oCmd.Parameters.Add(parmOrder)
			rdSrc = oCmd.ExecuteReader
			While rdSrc.Read
				strResults = "Customer #" & rdSrc("CustomerID") & "-" & _
					rdSrc("CompanyName") & " Orders" & vbCrLf
				txtResults.AppendText(strResults)
				rdMaster = CType(rdSrc("rsOrd"), OleDbDataReader)
				While rdMaster.Read
					strResults = "  " & rdMaster("OrderId") & " on " & _
						rdMaster("OrderDate") & " for " & rdMaster("OrdAmt") & ":" & vbCrLf
					txtResults.AppendText(strResults)
					rdDetail = CType(rdMaster("rsDet"), OleDbDataReader)
					While rdDetail.Read
						strResults = "    Product " & rdDetail("ProductId") & _
							" Qty " & rdDetail("Quantity") & " Unit Price $" & _
							rdDetail("UnitPrice") & vbCrLf
						txtResults.AppendText(strResults)
					End While
					rdDetail.Close()
				End While
				rdMaster.Close()
			End While
			rdSrc.Close()
			rdSrc = Nothing
			rdMaster = Nothing
			rdDetail = Nothing
			oCmd.Dispose()

		Catch theException As Exception
			MsgBox("Got exception " & theException.ToString & _
					" from " & theException.Source)
		Finally
			If Not rdDetail Is Nothing Then rdDetail.Close()
			If Not rdMaster Is Nothing Then rdMaster.Close()
			If Not rdSrc Is Nothing Then rdSrc.Close()
		End Try

	End Sub

	Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' The connection stays open for the form's lifetime. The button handlers assign it to
		' their commands without opening it, so they rely on this having run first.
		OleDbConnection1.Open()
	End Sub
End Class
