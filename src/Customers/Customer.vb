' Customer records, with their addresses and contacts, are read and checked through SQL Server
' stored procedures wrapped by VelveTra.Support.Database. The constructor fixes the table aliases
' and procedure names held in inherited properties. The EDI lookups build their own commands, pass
' the current user name first and return the procedure's result. The GetByID override adds a
' DataRelation on top of the inherited load, so it relies on that load returning tables named
' Address and Contact.
Option Strict Off

Namespace Customers

	Public Class Customer
		Inherits VelveTra.Base.BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            ' Address and Contact, aliases three and five, are the table names the GetByID
            ' override looks up when it builds its relation.
            Me.TableAlias1 = "Customer"
            Me.TableAlias2 = "Customer_Meta"
            Me.TableAlias3 = "Address"
            Me.TableAlias4 = "Address_Meta"
            Me.TableAlias5 = "Contact"
            Me.TableAlias6 = "Contact_Meta"

            Me.TableAliasSearch = "Customer"

            Me.StoredProcInsert = "p_obj_Customer_insert"
            Me.StoredProcUpdate = "p_obj_Customer_update"
            Me.StoredProcDelete = "p_obj_Customer_delete"
            Me.StoredProcSearch = "p_obj_Customer_search"
            Me.StoredProcGetByID = "p_obj_Customer_getbyid"

            Me.StoredProcExport = "p_obj_customer_export"
            Me.StoredProcImport = "p_obj_customer_import"
            Me.StoredProcDeleteByID = "p_obj_customer_deletebyid"
        End Sub

        ''' <summary>
        ''' Returns True only when the procedure's first result table has no rows, so one or more
        ''' returned rows give False; a result with no tables at all makes Tables(0) throw.
        ''' </summary>
        Public Function UniqueEDIReference(ByVal pCustomerID As Integer, ByVal strEDIReference As String) As Boolean
            Dim objDatabase As VelveTra.Support.Database
            Dim objDataSet As DataSet

            objDatabase = New VelveTra.Support.Database("p_obj_customer_unique_edireference", Me.ConnectString, True, False)
            objDatabase.Add("@UserName", Me.UserName)
            objDatabase.Add("@CustomerID", pCustomerID)
			objDatabase.Add("@EDIReference", strEDIReference)
			objDataSet = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet)

			If objDataSet.Tables(0).Rows.Count = 0 Then
				Return True
			Else
				Return False
			End If

		End Function

		Public Function GetByEDIReference(ByVal strEDIReference As String) As DataSet

			Dim objDatabase As VelveTra.Support.Database

			objDatabase = New VelveTra.Support.Database("p_obj_customer_getbyedireference", Me.ConnectString, True, False)
			objDatabase.Add("@UserName", Me.UserName)
			objDatabase.Add("@EDIReference", strEDIReference)

			Return objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet)

		End Function

		Public Function GetByEDIEmail(ByVal strEmail As String) As DataSet

			Dim objDatabase As VelveTra.Support.Database

			objDatabase = New VelveTra.Support.Database("p_obj_customer_getby_ediemail", Me.ConnectString, True, False)
			objDatabase.Add("@UserName", Me.UserName)
			objDatabase.Add("@Email", strEmail)

			Return objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet)

		End Function


		Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet

			Dim objDataSet As Data.DataSet

			objDataSet = MyBase.GetByID(tintEntityID, tblnCancelRecentlyUsed, strRunAsUser)

			' Links Address.AddressID to Contact.AddressID so each address row reaches its
			' contacts through GetChildRows("Contact"). It throws if either table or column is
			' missing, and because Relations.Add creates constraints by default, a non-null
			' contact AddressID with no matching address row also makes the call fail.
			objDataSet.Relations.Add("Contact", objDataSet.Tables("Address").Columns("AddressID"), objDataSet.Tables("Contact").Columns("AddressID"))

			Return objDataSet

    End Function

  End Class

End Namespace
