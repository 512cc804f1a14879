' Maps enquiry records onto stored procedures. The constructor registers table and procedure names
' with the base object. Insert and Update send the dataset as XML plus the first row's Notes as a
' separate parameter. GetNextName reads a default from the metadata returned by GetByID. Update
' takes its dataset as Object.
Imports VelveTra.Support
Imports System.Linq



Namespace Estimating

Public Class Enquiry
    Inherits Base.BaseBusinessObject
 
#Region " Constructors "

	  Public Sub New(
          ByVal tstrUserName As String,
          ByVal tstrConnectString As String
          )
      MyBase.New(tstrUserName, tstrConnectString, "", "")

      ' Each data table is paired with a _Meta table. GetNextName depends on TableAlias2 naming
      ' the metadata table in the GetByID result.
      Me.TableAlias1 = "Enquiry"
      Me.TableAlias2 = "Enquiry_Meta"

      Me.TableAlias3 = "EstimateEnquiry"

      Me.TableAlias4 = "ChildEnquiries"
      Me.TableAlias5 = "EnquiryProjectPeople"
      Me.TableAlias6 = "EnquiryProjectPeople_Meta"

      Me.TableAliasSearch = "Enquiry"
      Me.StoredProcInsert = "p_obj_enquiry_insert"
      Me.StoredProcUpdate = "p_obj_enquiry_update"
      Me.StoredProcDelete = "p_obj_enquiry_delete"
      Me.StoredProcSearch = "p_obj_enquiry_search"
      Me.StoredProcGetByID = "p_obj_enquiry_getbyid"
      Me.StoredProcDeleteByID = "p_obj_enquiry_deletebyid"

    End Sub

#End Region


#Region "Insert Override"

    Public Overrides Function Insert(ByVal tobjDataSet As DataSet) As Integer

      Dim datDatabase As Database

      ' With no insert procedure configured, Exit Function returns the Integer default 0.
      If Me.StoredProcInsert = "" Then

        Exit Function
      Else
        datDatabase = New Database(
                  Me.StoredProcInsert,
                  Me.ConnectString, True, False, True
                    )
        datDatabase.Add("@UserName", Me.UserName)
        datDatabase.Add("@XML", tobjDataSet.GetXml)
        ' Notes is read from row 0 of the first table, so that table must hold at least one row. A
        ' DBNull value is sent as an empty string.
        datDatabase.Add("@Notes", IIf(Not IsDBNull(tobjDataSet.Tables(0).Rows(0).Item("Notes")), tobjDataSet.Tables(0).Rows(0).Item("Notes"), ""))
        Return CInt(datDatabase.Execute(Database.ResultType.Scalar, False, True))

      End If

    End Function

#End Region

#Region "Update Override"

    Public Overrides Sub Update(ByVal tobjDataSet As Object)
      Dim datDatabase As Database

      If Me.StoredProcUpdate = "" Then
        Throw New Exception("The enquiry object does not support update functionality")
      Else   'Enquiry Notes holds the values for the enquiry page

        ' StripMetadata runs before GetXml, so the XML sent reflects the dataset after that call.
        ' Because the parameter is Object, GetXml and Tables are late-bound and resolved at run
        ' time.
        StripMetadata(tobjDataSet)

        datDatabase = New Database(
                Me.StoredProcUpdate,
                Me.ConnectString, True, False, True
                  )

        datDatabase.Add("@UserName", Me.UserName)
        datDatabase.Add("@XML", tobjDataSet.GetXml)
        datDatabase.Add("@Notes", IIf(Not IsDBNull(tobjDataSet.Tables(0).Rows(0).Item("Notes")), tobjDataSet.Tables(0).Rows(0).Item("Notes"), ""))
        datDatabase.Execute(Database.ResultType.Scalar, False, True)

      End If

    End Sub

#End Region

    Function GetNextName() As String

      Dim objMetaRow As DataRow
      Dim lstrDefault As String

      ' GetByID with ID 0 is used only for its metadata table. Rows whose ColumnName is 'Name' are
      ' scanned, and the first non-null Default wins. For example, defaults DBNull then 'ENQ'
      ' return 'ENQ'. If no row qualifies, the result is an empty string.
      Dim datMeta As DataRow() = MyBase.GetByID(0, False, "").Tables(Me.TableAlias2).Select("[ColumnName] = 'Name'", "")
      If datMeta IsNot Nothing Then
        For Each objMetaRow In datMeta
          If Not IsDBNull(objMetaRow("Default")) Then
            lstrDefault = CStr(objMetaRow("Default"))
            Return lstrDefault
          End If
        Next
      End If
      Return ""

    End Function

    Function ChildEnquiriesWithAdjustedValues(ByVal pID As Integer) As DataSet

      Dim datDatabase As Database

      datDatabase = New Database(
              "p_obj_enquiry_childenquiries_withadjustedvalues",
              Me.ConnectString, True, False, True
                )

      datDatabase.Add("@UserName", Me.UserName)
      datDatabase.Add("@ID", pID)

      ' The dataset is returned without renaming its tables.
      Return DirectCast(datDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

    End Function

  End Class

End Namespace 'EndNamespace
