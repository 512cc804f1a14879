' Gives the contact business object its base-class setup and a few calls that go straight to
' stored procedures. The constructor names the table aliases and the insert, update, delete,
' search and get-by-id procedures that the base class uses. Each other method builds a Database
' call with the current UserName as its first parameter, then either returns the scalar or DataSet
' reply or discards it. Methods that take a DataSet send the whole set as its GetXml text rather
' than row by row.
Imports VelveTra.Support
Imports Library.Interface
Imports Library.Utility
Imports System.Data

Namespace Contact

    Public Class Contact
        Inherits Base.BaseBusinessObject

        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            'Objects own alias should be set in TableAlias1
            'When filtering relationship tables user defined data TableAlias1 will be replaced with that of the current relationship table.

            TableAlias1 = "Contact"
            TableAlias2 = "Contact_Meta"
            TableAlias3 = "Address"
            TableAlias4 = "Address_Meta"
            TableAliasSearch = "Contact"
            StoredProcInsert = "p_obj_Contact_insert"
            StoredProcUpdate = "p_obj_Contact_update"
            StoredProcDelete = "p_obj_Contact_delete"
            StoredProcSearch = "p_obj_Contact_search"
            StoredProcGetByID = "p_obj_Contact_getbyid"
            StoredProcDeleteByID = "p_obj_contact_deletebyid"
        End Sub

        ''' <summary>
        ''' Sends the whole contact DataSet as XML and converts the procedure's scalar reply with
        ''' CType to Double; a DBNull reply throws InvalidCastException instead of giving zero.
        ''' </summary>
        Public Function GetMaxEmailSize(ByVal tobjContactDataSet As DataSet) As Double
            Dim objDb As New Database("p_obj_contact_get_emailsize", ConnectString, True, False, True)
            objDb.Add("@username", UserName)
            objDb.Add("@XML", tobjContactDataSet.GetXml())
            Return CType(objDb.Execute(Database.ResultType.Scalar, False, True), Double)
        End Function

        ''' <summary>
        ''' Sends one id and the active flag; a Scalar result is asked for but thrown away.
        ''' </summary>
        Public Sub BatchUpdate(ActiveState As Boolean, id As Integer)
            Dim objDb As New Database("p_obj_contact_batchupdate", ConnectString, True, False, True)
            objDb.Add("@username", UserName)
            objDb.Add("@id", id)
            objDb.Add("@ActiveState", ActiveState)
            objDb.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        Public Function GetAddressContactPickList(ByVal CompanyID As Integer, ByVal AddressSourceTypeID As Integer, ByVal ContactsOnly As Boolean) As DataSet
            Dim d As New Database("p_obj_contact_address_picklist", ConnectString, True, False, True)
            d.Add("@username", UserName)
            d.Add("@ID", CompanyID)
            d.Add("@TypeID", AddressSourceTypeID)
            d.Add("@Contact", ContactsOnly)
            Return CType(d.Execute(Database.ResultType.DataSet, False, True), DataSet)
        End Function

        ''' <summary>
        ''' The three option integers are passed unchanged for the procedure to interpret; the
        ''' contacts travel as one XML document and nothing comes back.
        ''' </summary>
        Public Sub OutlookImport(ByVal Contacts As DataSet, ByVal CompanyImportOption As Integer, ByVal AddressImportOption As Integer, ByVal ContactImportOption As Integer)
            Dim d As New Database("p_obj_contact_outlook_import", ConnectString, True, False, True)
            d.Add("@username", UserName)
            d.Add("@xml", Contacts.GetXml())
            d.Add("@companyoption", CompanyImportOption)
            d.Add("@addressoption", AddressImportOption)
            d.Add("@contactoption", ContactImportOption)
            d.Execute(Database.ResultType.Scalar, False, True)

        End Sub

    End Class

End Namespace
