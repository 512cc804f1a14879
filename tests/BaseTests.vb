Imports System.IO
Imports VelveTra.Base
Imports VelveTra.CadInterfaces
Imports VelveTra.SystemSettings

''' <summary>BASE jobs: what every business object inherits from BaseBusinessObject, and the CAD interfaces.</summary>
Public Class BaseTests
    ''' <summary>
    ''' The import writes its error and duplicate logs to this folder, and the import test reads and
    ''' deletes those files directly.
    ''' </summary>
    Private ReadOnly LogFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Lorvivia-CDBDF0B5-120E-4D59-9EFD-C681F469ABD3\DataportLog\"

    ''' <summary>The XML a procedure last received in a parameter, as a document.</summary>
    Private Function SentXml(procedure As String, Optional parameter As String = "@XML") As XmlDocument
        ' The parameter defaults to @XML, but some procedures receive a second XML argument, such
        ' as @CustomFields or @BatchUpdateRows.
        Dim doc As New XmlDocument()
        doc.LoadXml(StandIn.Sent(procedure)(parameter))
        Return doc
    End Function

    Private Function TempFile(text As String) As String
        ' Returns the path of a new temp file holding the text; the caller deletes it.
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, text)
        Return file
    End Function

    ''' <summary>A one-row custom-field table as p_obj_userfield_get/_data_get return it: every slot's
    ''' Label, Active, Mandatory and value column, all inactive but the {slot, label, value, mandatory} given.</summary>
    Private Function Slots(name As String, ParamArray active()() As Object) As DataTable
        Dim table As New DataTable(name)
        For Each group In {"String", "Float", "DateTime", "Bool"}
            ' Slot counts per group are 22 String, 8 Float, 6 DateTime and 4 Bool, 40 in all, with
            ' four columns each (160 wide). For example, the 31st slot (index 30) is DateTime1,
            ' because 22 + 8 = 30.
            For i = 1 To If(group = "String", 22, If(group = "Float", 8, If(group = "DateTime", 6, 4)))
                table.Columns.Add(group & i & "Label", GetType(String))
                ' DefaultValue False leaves every slot inactive and optional unless the list
                ' passed in names it.
                table.Columns.Add(group & i & "Active", GetType(Boolean)).DefaultValue = False
                table.Columns.Add(group & i & "Mandatory", GetType(Boolean)).DefaultValue = False
                table.Columns.Add(group & i, If(group = "String", GetType(String), If(group = "Float", GetType(Double), If(group = "DateTime", GetType(DateTime), GetType(Boolean)))))
            Next
        Next
        ' Settings come back as one wide row, not one row per field.
        Dim row = table.NewRow()
        ' Each entry is {prefix, label, value, mandatory}. For example, {"Float2", "Weight",
        ' DBNull, False} sets Float2Label, Float2Active = True, Float2 and Float2Mandatory.
        For Each slot In active
            row(slot(0) & "Label") = slot(1)
            row(slot(0) & "Active") = True
            ' The bare prefix is the name of the value column.
            row(CStr(slot(0))) = slot(2)
            row(slot(0) & "Mandatory") = slot(3)
        Next
        table.Rows.Add(row)
        Return table
    End Function

    <Fact>
    Public Sub MaintainRecords_InsertSearchGetUpdateDelete()
        StandIn.Reset()
        Dim codes As New CostCode("tester", StandIn.Url)
        Dim data As New DataSet()
        data.Tables.Add(StandIn.MakeTable("CostCode", "CostCodeID,Name,Notes", {0, "Steel", "first"}))
        data.Tables.Add(StandIn.MakeTable("CostCode_Meta", "Field", {"x"}))
        ' ID 0 marks a new record; the first insert after Reset is expected to get ID 1.
        Dim first = codes.Insert(data)
        Assert.Equal(1, first)
        ' Insert is expected to wrap Notes in |~ markers in the caller's own row and to drop the
        ' _Meta table from the caller's DataSet.
        Assert.Equal("|~first|~", data.Tables(0).Rows(0)("Notes"))
        Assert.False(data.Tables.Contains("CostCode_Meta"))
        Dim second As New DataSet()
        second.Tables.Add(StandIn.MakeTable("CostCode", "CostCodeID,Name", {0, "Paint"}))
        Assert.Equal(2, codes.Insert(second))

        Dim found = codes.Search({10, DBNull.Value, "Pai*"})
        Assert.Equal("CostCode", found.Tables(0).TableName)
        Assert.Equal("Paint", found.Tables(0).Rows.Cast(Of DataRow).Single()("Name"))
        ' The name filter goes as given, with its * wildcard unchanged.
        Assert.Equal("Pai*", StandIn.Sent("p_obj_CostCode_search")("@name"))

        Dim byId = codes.GetByID(2)
        Assert.Equal("CostCodeObject", byId.DataSetName)
        byId.Tables("CostCode").Rows(0)("Name") = "Paint shop"
        codes.Update(byId)
        Assert.Equal("Paint shop", codes.GetByID(2).Tables(0).Rows(0)("Name"))

        codes.Delete(1)
        Assert.Equal(1, codes.Search({10, DBNull.Value, ""}).Tables(0).Rows.Count)
        ' Delete by ID goes to the lower-case procedure name, with @id sent as text.
        Assert.Equal("1", StandIn.Sent("p_obj_costcode_deletebyid")("@id"))

        ' ValidationEvent writes to the console, so output is sent to a StringWriter. The Finally
        ' block restores it even if reading throws, so later tests do not keep writing into the
        ' buffer.
        Dim console As New StringWriter()
        Dim before = System.Console.Out
        System.Console.SetOut(console)
        Try
            Dim schemas As New Schema.XmlSchemaSet()
            ' The schema types CostCode as xs:int, so the text Steel raises a validation error,
            ' which is routed to codes.ValidationEvent.
            schemas.Add("", XmlReader.Create(New StringReader("<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema""><xs:element name=""CostCode"" type=""xs:int""/></xs:schema>")))
            Dim settings As New XmlReaderSettings() With {.ValidationType = ValidationType.Schema, .Schemas = schemas}
            AddHandler settings.ValidationEventHandler, AddressOf codes.ValidationEvent
            Using reader = XmlReader.Create(New StringReader("<CostCode>Steel</CostCode>"), settings)
                ' Validation happens only as the reader advances, so the document is read to its
                ' end.
                While reader.Read() : End While
            End Using
        Finally
            System.Console.SetOut(before)
        End Try
        Assert.StartsWith(vbTab & "Validation error: ", console.ToString())
    End Sub

    <Fact>
    Public Sub MaintainRecords_SearchAndGetByIDSendTheirOptionsAndAFailedUpdateUnwrapsTheNotes()
        StandIn.Reset()
        ' DisplayInstance = True adds @DisplayInstance=1 to search and GetByID calls.
        Dim codes As New CostCode("tester", StandIn.Url) With {.DisplayInstance = True}
        ' The sent keys show the filter layout: the first element is not sent, the second is @id,
        ' the third is @name, and the rest are @p1, @p2 and so on. "[" in the name is escaped as
        ' "[[]" for SQL LIKE, "" becomes "*", and the trailing DBNull is dropped.
        codes.Search({DBNull.Value, 4, "A[1]", "x", "", DBNull.Value})
        Dim sent = StandIn.Sent("p_obj_CostCode_search")
        Assert.Equal({"@username", "@id", "@name", "@p1", "@p2", "@DisplayInstance"}, sent.Keys)
        Assert.Equal({"tester", "4", "A[[]1]", "x", "*", "1"}, sent.Values)
        ' True is sent as @CancelRecentlyUsed=1, and the third argument replaces the user name in
        ' @username.
        codes.GetByID(3, True, "auditor")
        Assert.Equal({"@username=auditor", "@id=3", "@DisplayInstance=1", "@CancelRecentlyUsed=1"}, StandIn.Sent("p_obj_CostCode_getbyid").Select(Function(p) p.Key & "=" & p.Value))

        ' A stub_errors row makes the named procedure fail with the given message, which Update is
        ' expected to rethrow as is.
        StandIn.Load(StandIn.MakeTable("stub_errors", "Procedure,Message", {"p_obj_CostCode_update", "Name already used"}))
        Dim data As New DataSet()
        data.Tables.Add(StandIn.MakeTable("CostCode", "CostCodeID,Name,Notes", {3, "Steel", "old"}))
        Dim failure = Assert.Throws(Of Exception)(Sub() codes.Update(data))
        Assert.Equal("Name already used", failure.Message)
        ' The XML that was sent carries the wrapped Notes, yet after the failure the caller's row
        ' holds its original text again.
        Assert.Equal("|~old|~", SentXml("p_obj_CostCode_update").SelectSingleNode("//Notes").InnerText)
        Assert.Equal("old", data.Tables(0).Rows(0)("Notes"))
    End Sub

    <Fact>
    Public Sub ImportExport_SendsTheFileInBatchesAndIndentsTheExport()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_costcode_import", "Status,Message", {0, ""}),
                     StandIn.MakeTable("p_obj_costcode_export", "XML", {"<CostCode><Name>Steel</Name></CostCode>"}, {"<CostCode><Name>Paint</Name></CostCode>"}))
        Dim codes As New CostCode("tester", StandIn.Url)
        Dim progress As New List(Of String)
        ' The handler receives total, imported, duplicates and failed counts.
        AddHandler codes.ImportXMLEventNotification, Sub(total, imported, duplicates, failed) progress.Add(total & "/" & imported & "/" & duplicates & "/" & failed)
        Dim file = TempFile("<Codes><CostCode><Name>A</Name></CostCode><CostCode><Name>B</Name></CostCode><CostCode><Name>C</Name></CostCode></Codes>")
        ' Batch size 2 with three records gives two calls: A and B, then C alone. The extra values
        ' go as @p1=x and @p2=*, and DBNull is dropped.
        codes.Import(file, 2, {"x", "", DBNull.Value})
        Assert.Equal({"p_obj_costcode_import", "p_obj_costcode_import"}, StandIn.Procedures())
        ' Sent keeps only the last call, so the first batch is read from StandIn.Commands.
        Assert.Equal("<Import><CostCode><Name>A</Name></CostCode><CostCode><Name>B</Name></CostCode></Import>", StandIn.Commands()(0).SelectSingleNode("Parameter[@Name='@XML']/@Value").Value)
        Dim sent = StandIn.Sent("p_obj_costcode_import")
        Assert.Equal({"@UserName", "@XML", "@p1", "@p2"}, sent.Keys)
        Assert.Equal({"<Import><CostCode><Name>C</Name></CostCode></Import>", "x", "*"}, sent.Values.Skip(1))
        ' Progress is raised twice per batch: 3/2/0/0 after the first batch of two, and 3/3/0/0
        ' after the second.
        Assert.Equal({"3/2/0/0", "3/2/0/0", "3/3/0/0", "3/3/0/0"}, progress)

        Dim exported = codes.Export("7")
        Assert.Equal("7", StandIn.Sent("p_obj_costcode_export")("@ID"))
        ' Export gathers the returned rows under a root element, indented two spaces per level.
        Assert.Equal({"<root>", "  <CostCode>", "    <Name>Steel</Name>", "  </CostCode>", "  <CostCode>", "    <Name>Paint</Name>", "  </CostCode>", "</root>"},
                     exported.Split({vbCrLf, vbLf}, StringSplitOptions.None))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub Import_EachStatusRaisesItsEventAndWritesItsLog()
        Dim codes As New CostCode("tester", StandIn.Url)
        Dim events As New List(Of String)
        AddHandler codes.ImportXMLEventErrorNotification, Sub(record, message) events.Add("error " & record & " " & message)
        AddHandler codes.ImportXMLEventDuplicateNotification, Sub(record) events.Add("duplicate " & record)
        AddHandler codes.ImportXMLEventNotification, Sub(total, imported, twins, failed) events.Add(total & "/" & imported & "/" & twins & "/" & failed)
        Dim records = "<CostCode><Name>A</Name></CostCode><CostCode><Name>B</Name></CostCode>"
        Dim file = TempFile("<Codes>" & records & "</Codes>")
        Dim errors = LogFolder & "Import_CostCode_Errors.xml", duplicates = LogFolder & "Import_CostCode_Duplicates.xml"
        ' Statuses 1 and 3 count as errors and 2 as a duplicate. Each pass resets the calls and
        ' deletes both logs, so only that pass's file can exist.
        For Each status In {1, 2, 3}
            StandIn.Reset()
            ' With batch size 5, both records go in one call. Each pass therefore raises one error
            ' or duplicate event with 2, then counts of 2/2/0/1 or 2/2/1/0.
            StandIn.Load(StandIn.MakeTable("p_obj_costcode_import", "Status,Message", {status, "Name missing"}))
            IO.File.Delete(errors)
            IO.File.Delete(duplicates)
            codes.Import(file, 5)
            ' The log wraps the records of the rejected batch in an Errors or Duplicates root,
            ' with nothing else.
            Assert.Equal(If(status = 2, "<Duplicates>", "<Errors>") & records & If(status = 2, "</Duplicates>", "</Errors>"), IO.File.ReadAllText(If(status = 2, duplicates, errors)))
            Assert.False(IO.File.Exists(If(status = 2, errors, duplicates)))
        Next
        Assert.Equal({"error 2 Name missing", "2/2/0/1", "duplicate 2", "2/2/1/0", "error 2 Name missing", "2/2/0/1"}, events)
        IO.File.Delete(errors)
        IO.File.Delete(duplicates)

        ' A path that does not exist surfaces as this message, not as a file-not-found exception.
        Assert.Equal("Invalid file format", Assert.Throws(Of Exception)(Sub() codes.Import(file & ".missing")).Message)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub PermissionCheck_TrueUnlessTheProcedureRefuses()
        StandIn.Reset()
        Dim codes As New CostCode("tester", StandIn.Url)
        Assert.Equal("CostCode", codes.GetBusinessObjectName)
        ' Sent values are the user, the object name and the action's enum name. The answer is True
        ' when the procedure does not fail.
        Assert.True(codes.VerifyUserPermissions1(BaseBusinessObject.enuSystemAction.UpdateCustomFieldValues))
        Assert.Equal({"tester", "CostCode", "UpdateCustomFieldValues"}, StandIn.Sent("p_sup_get_user_object_permissions").Values)
        StandIn.Load(StandIn.MakeTable("stub_errors", "Procedure,Message", {"p_sup_get_user_object_permissions", "Access denied"}))
        ' A failing permission procedure gives False rather than an exception.
        Assert.False(codes.VerifyUserPermissions1(BaseBusinessObject.enuSystemAction.Delete))
        Assert.Equal("Delete", StandIn.Sent("p_sup_get_user_object_permissions")("@action"))
    End Sub

    <Fact>
    Public Sub WhereUsed_ReturnsTheTablesAsTheProcedureGivesThem()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_systemobject_getwhereused", "ObjectName,Count", {"Item", 3}, {"Contract", 1}),
                     StandIn.MakeTable("p_obj_systemobject_getwhereused_2", "ItemID", {11}))
        ' The result is named Tables and holds each returned table in order. Values sent are the
        ' user, the column name and the ID as text.
        Dim used = New CostCode("tester", StandIn.Url).GetWhereUsed("CostCodeID", 5)
        Assert.Equal("Tables", used.DataSetName)
        Assert.Equal(2, used.Tables.Count)
        Assert.Equal("Contract", used.Tables(0).Rows(1)("ObjectName"))
        Assert.Equal({"tester", "CostCodeID", "5"}, StandIn.Sent("p_obj_systemobject_getwhereused").Values)
    End Sub

    <Fact>
    Public Sub CustomFields_PivotToFortySlotRowsAndBack()
        StandIn.Reset()
        StandIn.Load(Slots("p_obj_userfield_get", {"String3", "Grade", DBNull.Value, True}, {"Float2", "Weight", DBNull.Value, False}, {"Bool4", "Painted", DBNull.Value, False}))
        Dim codes As New CostCode("tester", StandIn.Url)
        Dim fields = codes.GetUserFields().Tables("UserFieldInfo")
        ' One row per slot, active or not, so the count is always 40.
        Assert.Equal(40, fields.Rows.Count)
        ' DataType is named by group (Text, Numeric, Checkbox, and so on), and Mandatory comes
        ' from the slot's own column.
        Assert.Equal({"String3|Grade|True|Text|True", "Float2|Weight|True|Numeric|False", "Bool4|Painted|True|Checkbox|False"},
                     fields.Rows.Cast(Of DataRow).Where(Function(r) CBool(r("Active"))).Select(Function(r) r("ColumnName") & "|" & r("Label") & "|" & r("Active") & "|" & r("DataType") & "|" & r("Mandatory")))
        Assert.Equal("DateTime1", fields.Rows(30)("ColumnName"))
        Assert.Equal("CostCode", StandIn.Sent("p_obj_userfield_get")("@SystemObjectName"))

        ' Row 0 is String1, which is inactive until this change.
        fields.Rows(0)("Label") = "Mill"
        fields.Rows(0)("Active") = True
        codes.UpdateUserFields(fields.DataSet)
        Dim sent = SentXml("p_obj_userfield_update")
        ' The update is sent back as one wide row: String1 now has label Mill, is active and is
        ' optional, while String3 keeps its label and mandatory flag.
        Assert.Equal("Mill|True|False|Grade|True", String.Join("|", {"String1Label", "String1Active", "String1Mandatory", "String3Label", "String3Mandatory"}.Select(Function(n) sent.SelectSingleNode("//" & n).InnerText)))

        StandIn.Reset()
        ' A table with no rows still yields all 40 slots, each inactive and with an empty label.
        Dim none = Slots("p_obj_userfield_get")
        none.Rows.Clear()
        StandIn.Load(none)
        Dim empty = codes.GetUserFields().Tables(0)
        Assert.Equal(40, empty.Rows.Count)
        Assert.True(empty.Rows.Cast(Of DataRow).All(Function(r) Not CBool(r("Active")) AndAlso CStr(r("Label")) = ""))
    End Sub
    <Fact>
    Public Sub CustomFieldData_ActiveSlotsComeWithTypeCodesAndGoBackAsOneWideRow()
        StandIn.Reset()
        StandIn.Load(Slots("p_obj_userfield_data_get", {"String2", "Heat", "H123", False}, {"Float1", "Length", 6.5, True},
                           {"DateTime3", "Tested", New DateTime(2026, 3, 4, 10, 20, 30), False}, {"Bool1", "Checked", True, False}))
        Dim codes As New CostCode("tester", StandIn.Url)
        Dim data = codes.GetUserFieldData(9)
        ' Only active slots get rows, with numeric type codes: 1 String, 2 Float, 3 DateTime, 4
        ' Bool.
        Assert.Equal({"String2|Heat|1|False", "Float1|Length|2|True", "DateTime3|Tested|3|False", "Bool1|Checked|4|False"},
                     data.Tables("UserFieldData").Rows.Cast(Of DataRow).Select(Function(r) r("ColumnName") & "|" & r("Label") & "|" & r("DataType") & "|" & r("Mandatory")))
        Assert.Equal({"tester", "CostCode", "9"}, StandIn.Sent("p_obj_userfield_data_get").Values)

        codes.UpdateUserFieldData(9, data)
        Dim row = SentXml("p_obj_userfield_data_update").SelectSingleNode("//UserFieldData")
        ' One UserFieldData element has a child per active slot. Dates are written to the minute
        ' as year-month-day hours:minutes, and booleans as lower-case true.
        Assert.Equal({"String2=H123", "Float1=6.5", "DateTime3=2026-03-04 10:20", "Bool1=true"}, row.ChildNodes.Cast(Of XmlNode).Select(Function(n) n.Name & "=" & n.InnerText))
        Assert.Equal("9", StandIn.Sent("p_obj_userfield_data_update")("@ID"))

        StandIn.Load(Slots("[p_obj_userfield_data_get_batchupdate]", {"String2", "Heat", "H123", False}, {"Float1", "Length", 6.5, True}))
        Dim batch = codes.GetUserFieldBatchData()
        Assert.Equal({"String2|H123|1", "Float1|6.5|2"}, batch.Tables("UserFieldData").Rows.Cast(Of DataRow).Select(Function(r) r("ColumnName") & "|" & r("Value") & "|" & r("DataType")))
        ' Batch field data is fetched with @ID "0", since no single record is involved.
        Assert.Equal("0", StandIn.Sent("[p_obj_userfield_data_get_batchupdate]")("@ID"))
        ' Setting Clear on a slot asks for its value to be erased across the records.
        batch.Tables(0).Rows(0)("Clear") = True
        batch.Tables(0).Rows(1)("Value") = "7.25"
        Dim records As New DataSet()
        records.Tables.Add(StandIn.MakeTable("CostCode", "CostCodeID", {1}, {2}))
        codes.BatchUpdateUserFieldData(records, batch)
        Dim sent = SentXml("p_obj_userfield_batch_data_update")
        ' Each slot gets a Clear element, true only for the cleared one. The cleared slot's value
        ' is not sent, while Float1 goes with its new text.
        Assert.Equal({"true", "false", "7.25", "false"}, {"ClearString2", "ClearFloat1", "Float1", "ClearString1"}.Select(Function(n) sent.SelectSingleNode("//" & n).InnerText))
        Assert.Null(sent.SelectSingleNode("//String2"))
        ' The record keys travel separately in @BatchUpdateRows, one CostCodeID per record.
        Assert.Equal(2, SentXml("p_obj_userfield_batch_data_update", "@BatchUpdateRows").SelectNodes("//CostCodeID").Count)
    End Sub

    <Fact>
    Public Sub UserRestrictions_GetUpdateDelete()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_userrestriction_data_get", "UserID,Restricted", {1, True}),
                     StandIn.MakeTable("p_obj_userrestriction_data_get_2", "UserID,UserName", {1, "ann"}, {2, "bob"}))
        Dim codes As New CostCode("tester", StandIn.Url)
        ' Sent values are the user, the object name, the record ID and the facility ID. The two
        ' result tables are renamed Restricted and Users.
        Dim restrictions = codes.GetUserRestrictionData(4, 2)
        Assert.Equal({"Restricted", "Users"}, restrictions.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        Assert.Equal("bob", restrictions.Tables("Users").Rows(1)("UserName"))
        Assert.Equal({"tester", "CostCode", "4", "2"}, StandIn.Sent("p_obj_userrestriction_data_get").Values)
        codes.GetUserRestrictionData(4)
        ' Without the facility argument, @FacilityID is omitted rather than sent empty.
        Assert.False(StandIn.Sent("p_obj_userrestriction_data_get").ContainsKey("@FacilityID"))

        codes.UpdateUserRestrictionData(4, restrictions)
        Assert.Equal(2, SentXml("p_obj_userrestriction_data_update").SelectNodes("//Users").Count)
        Assert.Equal("4", StandIn.Sent("p_obj_userrestriction_data_update")("@ID"))
        codes.DeleteUserRestrictionData(4)
        Assert.Equal({"tester", "CostCode", "4"}, StandIn.Sent("p_obj_userrestriction_data_delete").Values)
    End Sub

    <Fact>
    Public Sub CadInterfaces_CustomFieldsTravelAsTheirOwnXml()
        StandIn.Reset()
        Dim cad As New CadInterface("tester", StandIn.Url)
        For Each name In {"Tekla", "SDS2"}
            Dim data As New DataSet()
            data.Tables.Add(StandIn.MakeTable("CADInterface", "CADInterfaceID,Name,Script", {0, name, "run " & name}))
            data.Tables.Add(StandIn.MakeTable("CustomFields", "ColumnName,ColumnMapping,DataType,SystemObjectID", {"String1", "Heat", CByte(1), 2}))
            Assert.Equal(If(name = "Tekla", 1, 2), cad.Insert(data))
            ' Insert removes CustomFields from the caller's DataSet and sends it as its own XML in
            ' @CustomFields. Script also goes as a separate parameter.
            Assert.False(data.Tables.Contains("CustomFields"))
        Next
        Assert.Equal("run SDS2", StandIn.Sent("p_obj_CadInterface_insert")("@Script"))
        Assert.Null(SentXml("p_obj_CadInterface_insert").SelectSingleNode("//CustomFields"))
        Assert.Equal("Heat", SentXml("p_obj_CadInterface_insert", "@CustomFields").SelectSingleNode("//CustomFields/ColumnMapping").InnerText)
        Assert.Equal({"Tekla", "SDS2"}, cad.Search({10, DBNull.Value, ""}).Tables("CADInterface").Rows.Cast(Of DataRow).Select(Function(r) r("Name")))

        ' The stored CustomFields column holds XML, which GetByID is expected to expand into a
        ' CustomFields table and to extend with a SystemObjectID column.
        StandIn.Load(StandIn.MakeTable("p_obj_CadInterface_getbyid", "CADInterfaceID,Name,Script,CustomFields", {2, "SDS2", "run",
                         "<NewDataSet><CustomFields><ColumnName>String1</ColumnName><ColumnMapping>Heat</ColumnMapping><DataType>1</DataType></CustomFields>" &
                         "<CustomFields><ColumnName>Float1</ColumnName><ColumnMapping>Length</ColumnMapping><DataType>2</DataType></CustomFields></NewDataSet>"}),
                     StandIn.MakeTable("p_obj_CadInterface_getbyid_2", "Field", {"Name"}))
        Dim byId = cad.GetByID(2)
        Assert.Equal({"CADInterface", "CADInterface_Meta", "CustomFields"}, byId.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        Assert.Equal({"Heat", "Length"}, byId.Tables("CustomFields").Rows.Cast(Of DataRow).Select(Function(r) r("ColumnMapping")))
        Assert.True(byId.Tables("CustomFields").Columns.Contains("SystemObjectID"))
        byId.Tables("CustomFields").Rows(1)("ColumnMapping") = "Cut length"
        cad.Update(byId)
        Assert.Equal("Cut length", SentXml("p_obj_CadInterface_update", "@CustomFields").SelectNodes("//ColumnMapping")(1).InnerText)
        Assert.Equal("run", StandIn.Sent("p_obj_CadInterface_update")("@Script"))
        cad.Delete(1)
        Assert.Equal("1", StandIn.Sent("p_obj_cadinterface_deletebyid")("@id"))

        StandIn.Load(StandIn.MakeTable("p_obj_cadinterface_export", "XML", {"<CADInterface><Name>SDS2</Name></CADInterface>"}),
                     StandIn.MakeTable("p_obj_cadinterface_import", "Status,Message", {0, ""}))
        Assert.Contains("<Name>SDS2</Name>", cad.Export())
        Dim file = TempFile("<List><CADInterface><Name>A</Name></CADInterface><CADInterface><Name>B</Name></CADInterface></List>")
        ' No batch size is given and the last call carries only B, so each record went in its own
        ' call.
        cad.Import(file)
        Assert.Equal("<Import><CADInterface><Name>B</Name></CADInterface></Import>", StandIn.Sent("p_obj_cadinterface_import")("@XML"))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub CadInterfaces_NoStoredCustomFieldsGiveAnEmptyTableOfTheSameShape()
        StandIn.Reset()
        ' A DBNull CustomFields value still yields a CustomFields table with all four columns and
        ' no rows.
        StandIn.Load(StandIn.MakeTable("p_obj_CadInterface_getbyid", "CADInterfaceID,Name,CustomFields", {3, "Tekla", DBNull.Value}),
                     StandIn.MakeTable("p_obj_CadInterface_getbyid_2", "Field", {"Name"}))
        Dim fields = New CadInterface("tester", StandIn.Url).GetByID(3).Tables(2)
        Assert.Equal("CustomFields", fields.TableName)
        Assert.Equal(0, fields.Rows.Count)
        Assert.Equal({"ColumnName", "ColumnMapping", "DataType", "SystemObjectID"}, fields.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
    End Sub

    <Fact>
    Public Sub CadTargetFields_ActiveSlotsOfTheNamedObject()
        StandIn.Reset()
        StandIn.Load(Slots("p_obj_userfield_get", {"String1", "Heat", DBNull.Value, True}, {"DateTime2", "Cast", DBNull.Value, False}))
        Dim cad As New CadInterface("tester", StandIn.Url)
        ' Passing a system object ID returns that object's active slots, with type codes and the
        ' ID on each row.
        Dim fields = cad.GetUserFieldData(VelveTra.Support.SystemObjects.ContractMarkItem).Tables("UserFieldInfo")
        Assert.Equal({"String1|Heat|1|True|2", "DateTime2|Cast|3|False|2"},
                     fields.Rows.Cast(Of DataRow).Select(Function(r) r("ColumnName") & "|" & r("Label") & "|" & r("DataType") & "|" & r("Mandatory") & "|" & r("SystemObjectID")))
        Assert.Equal("ContractMarkItem", StandIn.Sent("p_obj_userfield_get")("@SystemObjectName"))
        ' An ID with no known object sends an empty @SystemObjectName instead of failing.
        cad.GetUserFieldData(99)
        Assert.Equal("", StandIn.Sent("p_obj_userfield_get")("@SystemObjectName"))
    End Sub
End Class
