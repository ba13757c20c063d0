Imports System.Collections.Generic
Imports System.Web.HttpContext
Imports HelpersObnorelPublic
Imports AutoprovConsts
Imports log = HelpersAutoprov.Log
Imports AutoprovDB = HelpersAutoprov.DB

Partial Public Class Queries2
    Partial Public Class ImportExport

        ''' <summary>
        ''' Tables come from exportableTables when that array has entries. Otherwise they are every
        ''' dbTables member not listed in notExportableTables. If both are empty, an empty DataSet
        ''' is serialized. The table names are the enum member names, not GetTableName results. A
        ''' table that fails to read is logged and skipped.
        ''' </summary>
        Public Shared Function ExportDatabase(exportableTables As dbTables(), notExportableTables As dbTables()) As Byte()
            Dim DS_result As New DataSet()
            Dim tableNames As New ArrayList()

            If exportableTables IsNot Nothing AndAlso _
               exportableTables.Length > 0 Then

                For Each TB As dbTables In exportableTables
                    tableNames.Add(System.Enum.GetName(GetType(dbTables), TB))
                Next

            ElseIf notExportableTables IsNot Nothing AndAlso _
                    notExportableTables.Length > 0 Then

                ' For example, members A, B and C with notExportableTables {B} export A and C.
                For Each TB As dbTables In System.Enum.GetValues(GetType(dbTables))
                    If Array.IndexOf(notExportableTables, TB) < 0 Then
                        tableNames.Add(System.Enum.GetName(GetType(dbTables), TB))
                    End If
                Next
            End If

            For Each tableName As String In tableNames
                Dim DT As DataTable = Nothing
                Try
                    DT = SQL2.SELECT_FROM_TABLE(tableName, "", "")
                    DS_result.Tables.Add(DT)
                    ' Naming the table after the enum member lets ImportData use TableName as the
                    ' target table.
                    DS_result.Tables(DS_result.Tables.Count - 1).TableName = tableName
                Catch ex As Exception
                    log.WriteLog("ExportDatabase", String.Format("Table: {0}, Exception: {1}", tableName, ex.Message))
                End Try
            Next

            Return HelpersObnorelPublic.Data.SerializeDataset(DS_result, True, "DATASET_KEY_PLACEHOLDER")
        End Function

        ''' <summary>
        ''' Deserializes with the same key and flag used by the exporters. Each table that has
        ''' columns is optionally cleared, its rows are reduced to the columns the target table
        ''' actually has, and all rows are saved in one SaveMultiRows call. cntTables and cntRows
        ''' count saved tables and affected rows, and errors counts tables that failed. False is
        ''' returned only when deserialization yields Nothing.
        ''' </summary>
        Public Shared Function ImportData(data() As Byte, clearBeforeImport As Boolean, ByRef cntTables As Integer, ByRef cntRows As Integer, ByRef errors As Integer) As Boolean
            Dim DS_data As DataSet = HelpersObnorelPublic.Data.DeserializeDataset(data, True, "DATASET_KEY_PLACEHOLDER")
            cntTables = 0
            cntRows = 0
            errors = 0

            If DS_data IsNot Nothing Then
                For Each DT As DataTable In DS_data.Tables
                    Dim dbTableName As String = DT.TableName
                    Dim DC As DataColumnCollection = DT.Columns
                    If DC.Count > 0 Then
                        ' The first column serves as the key field, with its type, for
                        ' SaveMultiRows.
                        Dim fieldName As String = DC(0).ColumnName
                        Dim fieldType As Type = DC(0).DataType

                        If clearBeforeImport Then
                            ' Clearing happens before any row is mapped, so the table stays empty
                            ' if the save below fails.
                            SQL2.CLEAR_TABLE(dbTableName)
                        End If

                        ' A zero-row select exposes the target table's current columns. Columns
                        ' missing from it are dropped from every row.
                        Dim existingColumns As DataColumnCollection = SQL2.SELECT_FROM_TABLE_LIMIT_0(dbTableName).Columns

                        Dim collCollFieldValues As New List(Of List(Of SQL2.FieldValue))

                        For Each R As DataRow In DT.Rows
                            Dim collFieldValues As New List(Of SQL2.FieldValue)

                            For Each DCL As DataColumn In DC
                                Dim currField As String = DCL.ColumnName

                                If existingColumns.Contains(currField) Then
                                    Dim currValue As Object = R(currField)

                                    ' A phoneid in the schemes table that already exists in the
                                    ' database is replaced by a new GUID before saving.
                                    If dbTableName = AutoprovDB.GetTableName(dbTables.ninja_schemes) And currField.ToLower() = "phoneid" Then
                                        If Queries2.Common.ExistingValue("", dbTables.ninja_schemes, currField, currValue, GetType(String)) Then
                                            currValue = HelpersObnorelPublic.Common.NewGUID(32)
                                        End If
                                    End If

                                    ' The robotimestamp column is never written, even when the
                                    ' target has it.
                                    If currField.ToLower() <> "robotimestamp" Then
                                        collFieldValues.Add(New SQL2.FieldValue(currField, currValue))
                                    End If
                                End If
                            Next

                            ' A row is added even when none of its columns matched, which gives an
                            ' empty field list.
                            collCollFieldValues.Add(collFieldValues)
                        Next

                        Try
                            If collCollFieldValues.Count > 0 Then
                                Dim rowsAffected As Integer = 0
                                If SQL2.SaveMultiRows(dbTableName, collCollFieldValues, fieldName, fieldType, rowsAffected) Then
                                    cntTables += 1
                                    cntRows += rowsAffected
                                Else
                                    errors += 1
                                End If
                            End If
                        Catch ex As Exception
                            errors += 1
                            log.WriteLog("ImportDatabase", String.Format("Table: {0}, Exception: {1}", dbTableName, ex.Message))
                        End Try
                    End If
                Next

                DS_data.Dispose()
                DS_data = Nothing
            Else
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Records one row of backup statistics (byte length and table, row and error counts) in
        ''' the backups table.
        ''' </summary>
        Public Shared Function SaveAutoBackup(dataLength As Integer, cntTables As Integer, cntRows As Integer, cntErrors As Integer) As Boolean
            Dim paramValues As New ArrayList()
            paramValues.Add(New SQL2.FieldValue("DataLength", dataLength))
            paramValues.Add(New SQL2.FieldValue("CntTables", cntTables))
            paramValues.Add(New SQL2.FieldValue("CntRows", cntRows))
            paramValues.Add(New SQL2.FieldValue("CntErrors", cntErrors))

            Return SQL2.SaveRow(AutoprovDB.GetTableName(dbTables.ninja_backups), paramValues, "GUID", "", True)
        End Function

        ''' <summary>
        ''' Appends the rows that match condition as a new table named with the physical table name.
        ''' ExportSchemes and ExportData locate their tables by that name.
        ''' </summary>
        Private Shared Sub ExportDT(ByRef DS As DataSet, dbTable As dbTables, condition As String)
            Dim tableName As String = AutoprovDB.GetTableName(dbTable)

            DS.Tables.Add(SQL2.SELECT_FROM_TABLE(tableName, condition, ""))
            DS.Tables(DS.Tables.Count - 1).TableName = tableName
        End Sub

        ''' <summary>
        ''' Exports the schemes that are not deleted (all of them, or only schemeGUID), then their
        ''' params, files, groups and accounts, then the credentials of those accounts. DS is ByRef,
        ''' so a DataSet created here reaches the caller.
        ''' </summary>
        Public Shared Sub ExportSchemes(ByRef DS As DataSet, schemeGUID As String)
            If DS Is Nothing Then
                DS = New DataSet()
            End If

            Dim dbTable As String
            Dim condition As String
            Dim DT_schemes As DataTable
            Dim schemeGuids As ArrayList

            ' Export ninja_schemes into DS
            dbTable = AutoprovDB.GetTableName(dbTables.ninja_schemes)
            ' For example, "" gives Deleted=0, and "abc" gives Deleted=0 AND GUID='abc'.
            condition = "Deleted=0" & IIf(schemeGUID = "", "", String.Format(" AND GUID='{0}'", schemeGUID))
            DT_schemes = SQL2.SELECT_FROM_TABLE(dbTable, condition, "")
            DS.Tables.Add(DT_schemes)
            DS.Tables(DS.Tables.Count - 1).TableName = dbTable

            ' Export ninja_params, ninja_files, ninja_groups, ninja_accounts and ninja_accountcredentials into DS
            schemeGuids = New ArrayList()
            For Each R As DataRow In DT_schemes.Rows
                schemeGuids.Add(R("GUID"))
            Next
            If schemeGuids.Count > 0 Then
                ' For example, Deleted=0 AND schemeGUID IN ('g1','g2').
                condition = String.Format("Deleted=0 AND schemeGUID IN ({0})", HelpersObnorelPublic.Common.ArrayToString(schemeGuids, ",", "'", "'"))

                dbTable = AutoprovDB.GetTableName(dbTables.ninja_params)
                Dim DT_params_new As DataTable = SQL2.SELECT_FROM_TABLE(dbTable, condition, "")
                ' ExportData may already have added this table with the system-message params, so
                ' the rows are merged rather than added as a second table with the same name.
                If DS.Tables.Contains(dbTable) Then
                    DS.Tables(dbTable).Merge(DT_params_new)
                Else
                    DS.Tables.Add(DT_params_new)
                    DS.Tables(DS.Tables.Count - 1).TableName = dbTable
                End If

                ' Files are selected by scheme only, because their condition has the Deleted
                ' filter removed.
                ExportDT(DS, dbTables.ninja_files, Replace(condition, "Deleted=0 AND ", ""))
                ExportDT(DS, dbTables.ninja_groups, condition)
                ExportDT(DS, dbTables.ninja_accounts, condition)

                Dim accounts As New ArrayList()
                For Each R As DataRow In DS.Tables(AutoprovDB.GetTableName(dbTables.ninja_accounts)).Rows
                    accounts.Add(R("GUID"))
                Next

                ' When there are no accounts, no credentials table is added.
                If accounts.Count > 0 Then
                    condition = String.Format("AccountGUID IN ({0})", HelpersObnorelPublic.Common.ArrayToString(accounts, ",", "'", "'"))
                    ExportDT(DS, dbTables.ninja_accountcredentials, condition)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Always exports configuration and consts, then the optional parts. Params come before
        ''' schemes so ExportSchemes can merge into the existing params table. The result is
        ''' serialized with the same key and flag as ExportDatabase, so ImportData can read either.
        ''' </summary>
        Public Shared Function ExportData(doExportAgents As Boolean, doExportSchemes As Boolean, doExportParamsError As Boolean, doExportMessages As Boolean) As Byte()
            Dim DS As New DataSet()

            ' Export ninja_configurations into DS
            ExportDT(DS, dbTables.ninja_configuration, "Deleted=0")

            ExportDT(DS, dbTables.ninja_consts, "")

            If doExportAgents Then
                ExportDT(DS, dbTables.ninja_agents, "Deleted=0")
            End If

            If doExportMessages Then
                ExportDT(DS, dbTables.ninja_messages, "Deleted=0")
            End If


            If doExportParamsError Then
                ' Only params whose paramsType equals ParamsSystemMessages are exported here.
                ExportDT(DS, dbTables.ninja_params, String.Format("Deleted=0 AND paramsType={0}", CInt(ParamsTypes.ParamsSystemMessages)))
            End If

            If doExportSchemes Then
                ExportSchemes(DS, "")
                ' The DataSet is named only when schemes are included.
                DS.DataSetName = "WholeDatabase"
            End If

            Return HelpersObnorelPublic.Data.SerializeDataset(DS, True, "DATASET_KEY_PLACEHOLDER")
        End Function

    End Class
End Class
