' Stores file attachments linked to system objects through insert, update, delete, search and
' get-by-ID procedures, and adds a lookup by object ID and key. Insert and Update read only the
' first row of the first table they are given. They send the image and path as separate parameters
' beside the whole data set as XML. Insert clears the image before serialising so it travels once;
' Update does not, so its XML still holds the image.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings

    Public Class SystemObjectAttachment

        Inherits BaseBusinessObject

        Protected SystemObjectName As String = ""

        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            Me.TableAlias1 = "SystemObjectAttachment"
            Me.TableAlias2 = ""
            Me.TableAliasSearch = "SystemObjectAttachment"
            Me.StoredProcInsert = "p_obj_systemobjectattachment_insert"
            Me.StoredProcUpdate = "p_obj_systemobjectattachment_update"
            Me.StoredProcDelete = "p_obj_systemobjectattachment_delete"
            Me.StoredProcSearch = "p_obj_systemobjectattachment_search"
            Me.StoredProcGetByID = "p_obj_systemobjectattachment_getbyid"

        End Sub

        ''' <summary>
        ''' Returns the procedure's scalar result as an Integer. When no insert procedure name is
        ''' set, the body is skipped and the function returns 0, the Integer default. A DBNull image
        ''' or path leaves that parameter off the call.
        ''' </summary>
        Public Overrides Function Insert(ByVal tobjDataSet As System.Data.DataSet) As Integer

            If Me.StoredProcInsert <> "" Then
                Dim mobjDatabase As New VelveTra.Support.Database(Me.StoredProcInsert, Me.ConnectString, True, False, True)
                mobjDatabase.Add("@UserName", Me.UserName)
                If Not IsDBNull(tobjDataSet.Tables(0).Rows(0)("FileImage")) Then
                    mobjDatabase.Add("@FileImage", tobjDataSet.Tables(0).Rows(0)("FileImage"))
                End If
                If Not IsDBNull(tobjDataSet.Tables(0).Rows(0)("FilePath")) Then
                    mobjDatabase.Add("@FilePath", tobjDataSet.Tables(0).Rows(0)("FilePath"))
                End If
                ' The image is cleared only after it has been added as a parameter, so the XML
                ' does not carry it a second time. The caller's dataset keeps the cleared value.
                If Not IsDBNull(tobjDataSet.Tables(0).Rows(0)("FileImage")) Then
                    tobjDataSet.Tables(0).Rows(0)("FileImage") = DBNull.Value
                End If
                mobjDatabase.Add("@XML", tobjDataSet.GetXml)

                Return CType(mobjDatabase.Execute(Database.ResultType.Scalar, False, True), Integer)

            End If

        End Function

        ''' <summary>
        ''' The argument is typed Object, so GetXml and Tables are bound at run time and fail if the
        ''' object lacks them. Image and path are sent even when DBNull. GetXml runs before anything
        ''' changes, so the XML includes the image as well.
        ''' </summary>
        Public Overrides Sub Update(ByVal tobjDataSet As Object)

            If Me.StoredProcUpdate <> "" Then
                Dim mobjDatabase As New VelveTra.Support.Database(Me.StoredProcUpdate, Me.ConnectString, True, False, True)
                mobjDatabase.Add("@UserName", Me.UserName)
                mobjDatabase.Add("@XML", tobjDataSet.GetXml)
                mobjDatabase.Add("@FileImage", tobjDataSet.Tables(0).Rows(0)("FileImage"))
                mobjDatabase.Add("@FilePath", tobjDataSet.Tables(0).Rows(0)("FilePath"))
                mobjDatabase.Execute(Database.ResultType.Scalar, False, True)
            End If

        End Sub

        ''' <summary>
        ''' Fetches by the pair of system object ID and key through its own procedure. It names the
        ''' result SystemObjectAttachmentObject from TableAlias1 and passes it to the base class's
        ''' RenameDataTables, as SystemOption.GetAll does.
        ''' </summary>
        Public Overloads Function GetByID(ByVal tintSystemObjectID As Integer, ByVal tintSystemObjectKey As Integer) As DataSet

            Dim mobjDatabase As New Database("p_obj_systemobjectattachment_getbykey", Me.ConnectString, True, False, True)

            mobjDatabase.Add("@username", Me.UserName)
            mobjDatabase.Add("@SystemObjectID", tintSystemObjectID)
            mobjDatabase.Add("@SystemObjectKey", tintSystemObjectKey)
            Dim mobjDataSet As DataSet

            mobjDataSet = CType(mobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

            mobjDataSet.DataSetName = TableAlias1 + "Object"

            Me.RenameDataTables(mobjDataSet)

            Return mobjDataSet
        End Function

    End Class

End Namespace
