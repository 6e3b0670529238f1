' Performs the program's database work using the connection string in the module-level
' sConnectionString_edoka, so Loadparameters must have run first. Dossier listing and dossier
' status changes go through dbo.sp_elektr_dossier, where @fnkt chooses the operation and @param1
' carries the argument as text. Retrieval jobs go through one generic caller of
' dbo.sp_EDOKA_Dok_Retrival. Document blobs are read from doks into files under the temp folder,
' and zip files are read from disk and stored in table rows through SqlCommandBuilder. The status
' methods open and close the single shared conn_edoka connection themselves, so two such calls
' must not overlap.
Imports System.Data.SqlClient
Imports EDKB17.edokadb


Public Class clsDBZugriffe
    Dim dbconn As New EDKB17.edokadb.DB_Connection
    ''' <summary>
    ''' Backing table for DossierDaten. Get_Pendente_Dossiers clears and refills this table in
    ''' place, so a caller that holds a reference to it sees the new rows.
    ''' </summary>
    Private m_DossierDaten As New DataTable
    Public dsdaten As New DataSet
#Region "ZUGRIFFE AUF DIE KLAGEDTEN"
#Region "Properties"
    Public Property DossierDaten() As DataTable
        Get
            Return m_DossierDaten
        End Get
        Set(value As DataTable)
            m_DossierDaten = value
        End Set
    End Property

#End Region

    Public Function Get_Pendente_Dossiers() As Boolean
        Dim cmdtoexecute As New SqlCommand
        Dim da As New SqlDataAdapter(cmdtoexecute)
        With cmdtoexecute
            .CommandText = "dbo.sp_elektr_dossier"
            .CommandType = CommandType.StoredProcedure
            conn_edoka.sConnectionString = sConnectionString_edoka
            .Connection = conn_edoka.scoDBConnection
            .Connection.ConnectionString = sConnectionString_edoka
            ' The last SqlParameter argument is the value, so @fnkt is sent as 1 and @param1 as an
            ' empty string.
            .Parameters.Add(New SqlClient.SqlParameter("@fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 1))
            .Parameters.Add(New SqlClient.SqlParameter("@param1", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
            ' Fill adds to the rows already in the table, so without this clear each call would
            ' stack its result on top of the previous one.
            DossierDaten.Rows.Clear()


            Try
                ' The adapter opens the closed shared connection for the fill and closes it again
                ' afterwards, so no explicit Open is needed here.
                da.Fill(m_DossierDaten)
                Return True
            Catch ex As Exception 'if error occurs
                Return False
            Finally
                ' Only the command and the adapter are disposed, so the shared conn_edoka
                ' connection stays usable for later calls.
                .Dispose()
                da.Dispose()
            End Try
        End With

    End Function
    Public Function Set_Status_Dokumente_angefordert(dossiernr As Integer) As Boolean
        Dim cmdtoexecute As New SqlCommand

        With cmdtoexecute
            .CommandText = "dbo.sp_elektr_dossier"
            .CommandType = CommandType.StoredProcedure
            conn_edoka.sConnectionString = sConnectionString_edoka
            .Connection = conn_edoka.scoDBConnection
            ' ConnectionString may only be set while the shared connection is closed, and the
            ' Finally block below closes it again after each call.
            .Connection.ConnectionString = sConnectionString_edoka
            .Parameters.Add(New SqlClient.SqlParameter("@fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 3))
            .Parameters.Add(New SqlClient.SqlParameter("@param1", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, dossiernr))
            ' Open sits outside the Try, so a connection failure is thrown to the caller instead
            ' of becoming False. It also throws if the shared connection is still open from
            ' another call.
            .Connection.Open()
            Try
                .ExecuteNonQuery()
                Return True
            Catch ex As Exception 'if error occurs
                Return False
            Finally
                .Connection.Close()
                .Dispose()
            End Try
        End With
    End Function
    Public Function Set_Status_In_Bearbeitung(dossiernr As Integer) As Boolean
        Dim cmdtoexecute As New SqlCommand

        With cmdtoexecute
            .CommandText = "dbo.sp_elektr_dossier"
            .CommandType = CommandType.StoredProcedure
            conn_edoka.sConnectionString = sConnectionString_edoka
            .Connection = conn_edoka.scoDBConnection

            .Connection.ConnectionString = sConnectionString_edoka
            .Parameters.Add(New SqlClient.SqlParameter("@fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 2))
            .Parameters.Add(New SqlClient.SqlParameter("@param1", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, dossiernr))
            .Connection.Open()
            Try
                .ExecuteNonQuery()
                Return True
            Catch ex As Exception 'if error occurs
                Return False
            Finally
                .Connection.Close()
                .Dispose()
            End Try
        End With
    End Function
    Public Function Set_Status_Erfolgreich(dossiernr As Integer) As Boolean
        Dim cmdtoexecute As New SqlCommand

        With cmdtoexecute
            .CommandText = "dbo.sp_elektr_dossier"
            .CommandType = CommandType.StoredProcedure
            .Connection = conn_edoka.scoDBConnection

            .Connection.ConnectionString = sConnectionString_edoka
            .Parameters.Add(New SqlClient.SqlParameter("@fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 4))
            .Parameters.Add(New SqlClient.SqlParameter("@param1", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, dossiernr))
            .Connection.Open()
            Try
                .ExecuteNonQuery()
                Return True
            Catch ex As Exception 'if error occurs
                Return False
            Finally
                .Connection.Close()
                .Dispose()
            End Try
        End With
    End Function
    Public Function Set_Status_Failed(dossiernr As Integer) As Boolean
        Dim cmdtoexecute As New SqlCommand

        With cmdtoexecute
            .CommandText = "dbo.sp_elektr_dossier"
            .CommandType = CommandType.StoredProcedure
            conn_edoka.sConnectionString = sConnectionString_edoka
            .Connection = conn_edoka.scoDBConnection

            .Connection.ConnectionString = sConnectionString_edoka
            .Parameters.Add(New SqlClient.SqlParameter("@fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 5))
            .Parameters.Add(New SqlClient.SqlParameter("@param1", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, dossiernr))
            .Connection.Open()
            Try
                .ExecuteNonQuery()
                Return True
            Catch ex As Exception 'if error occurs
                Return False
            Finally
                .Connection.Close()
                .Dispose()
            End Try
        End With
    End Function
    Public Function Get_Dokumentbezeichnung(ByVal dokumentid As String) As DataTable
        Dim cmdtoexecute As New SqlCommand
        Dim dtb_docs As New Data.DataTable
        Dim da As New SqlDataAdapter(cmdtoexecute)
        With cmdtoexecute
            .CommandText = "dbo.sp_elektr_dossier"
            .CommandType = CommandType.StoredProcedure
            .Connection = conn_edoka.scoDBConnection

            .Connection.ConnectionString = sConnectionString_edoka
            .Parameters.Add(New SqlClient.SqlParameter("@fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 12))
            .Parameters.Add(New SqlClient.SqlParameter("@param1", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, dokumentid))
            Try
                da.Fill(dtb_docs)
                Return dtb_docs
            Catch ex As Exception 'if error occurs
                Return Nothing
            Finally
                .Dispose()
                da.Dispose()
                dtb_docs.Dispose()
            End Try
        End With
    End Function
    
    Public Function get_colddokumentid(dokumentid As String, fnkt As Integer) As String

        Dim cmdtoexecute As New SqlCommand 'creates a new SQL statement/command 
        cmdtoexecute.CommandText = "dbo.sp_get_colddokumentid"
        cmdtoexecute.CommandType = CommandType.StoredProcedure 'for stored procedure

        Dim dtb_docs As New Data.DataTable 'creates a new table for dataset
        Dim da As New SqlDataAdapter(cmdtoexecute) 'this dataadapter is for our command

        cmdtoexecute.Connection = conn_edoka.scoDBConnection

        Try
            cmdtoexecute.Parameters.Add(New SqlParameter("@dokumentid", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, dokumentid))
            cmdtoexecute.Parameters.Add(New SqlParameter("@fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, fnkt))
            ' Output values are only available after the procedure has finished, and Fill
            ' completes it before the value is read below.
            cmdtoexecute.Parameters.Add(New SqlParameter("@colddokumentid", SqlDbType.VarChar, 255, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, ""))
            cmdtoexecute.Parameters.Add(New SqlParameter("@coldpartnernr", SqlDbType.VarChar, 255, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, ""))
            da.Fill(dtb_docs)
            ' CStr throws on a DBNull output. The Catch turns that into a message box and a
            ' Nothing result.
            Return CStr(cmdtoexecute.Parameters("@colddokumentid").Value)
        Catch ex As Exception 'if error occurs
            MsgBox("Status Dokumentbearbeitung::" + cmdtoexecute.CommandText + "::" + ex.Message)

        Finally
            cmdtoexecute.Dispose() 'disposes the command
            da.Dispose() 'disposes the dataadapter
            dtb_docs.Dispose() 'disposes the datatable

        End Try


    End Function

    ''' <summary>
    ''' Loads the first doks row with a matching dokumentid and writes the bytes of its column 1 to
    ''' Temp_Folder\dokumentname, overwriting any existing file. A missing row, a column that is not
    ''' binary or a file error all end in the Catch.
    ''' </summary>
    Public Function get_dokument_from_db(Dokumentid As String, dokumentname As String) As String

        Dim dokumenttemp As String
        Dim objConnection As SqlClient.SqlConnection
        objConnection = New SqlClient.SqlConnection
        Dim objDataAdapter As SqlClient.SqlDataAdapter
        ' The id is bound as a parameter instead of being spliced into the SQL text.
        objDataAdapter = New SqlClient.SqlDataAdapter("Select * From doks where dokumentid=@dokumentid", objConnection)
        objDataAdapter.SelectCommand.Parameters.AddWithValue("@dokumentid", Dokumentid)
        Dim objCommandBuilder As SqlClient.SqlCommandBuilder
        objCommandBuilder = New SqlClient.SqlCommandBuilder(objDataAdapter)     ' needed for insert of new records
        Dim dsTemp As New DataSet
        ' Open the connection and fill the Dataset with required data
        Try
            ' hier die ConnectionString definieren oder aus einer Ini lesen.
            objConnection.ConnectionString = sConnectionString_edoka
            objConnection.Open()
            objDataAdapter.Fill(dsTemp, "docs")
            Dim aoBytes As Byte()
            ' Column 1 is taken by position, so the blob must stay the second column of doks. If
            ' no row matched, Rows(0) throws and the method returns False.
            aoBytes = dsTemp.Tables(0).Rows(0).Item(1)
            ' hier wird der Path aus dem Bytearray gebildet
            Dim iUpperBound As Long = UBound(aoBytes)
            ' Example: Temp_Folder C:\tmp and name a.pdf give C:\tmp\a.pdf. For a 3-byte array
            ' UBound is 2, so the write below covers 2 + 1 = 3 bytes.
            dokumenttemp = Globals.params.Temp_Folder + "\" & dokumentname 'here the row in the database is written the filename             ' "according to" the filename, the blob (memo) is written in the file. 
            ' Create a FileStream, pass it to the oBinaryWriter object
            Using fStream As New System.IO.FileStream(dokumenttemp, IO.FileMode.Create, IO.FileAccess.Write)
                ' Write byte array into the file with help of oBinaryWriter
                fStream.Write(aoBytes, 0, iUpperBound + 1)
            End Using
        Catch e As Exception
            ' The connection is closed on the failure path too, because the normal close further
            ' down is skipped.
            objConnection.Close()
            Return False
        End Try

        dsTemp = Nothing
        objDataAdapter = Nothing
        ' Close the Connection
        objConnection.Close()
        objConnection = Nothing
        Return True
    End Function
#End Region
#Region "Save Zipfile in Db"
    ''' <summary>
    ''' Reads the whole file into memory and stores it in Elektr_Dossier_ZIP with the dossier
    ''' number. The file is read before the Try, so a file error is thrown to the caller, while
    ''' database errors return False.
    ''' </summary>
    Public Function Save_ZipFile(dossiernr As Integer, ByVal Filename As String)
        Dim objConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection
        Dim objDataAdapter As SqlClient.SqlDataAdapter
        ' Filtering on key -1 fetches the column layout. When no row comes back, a new row is
        ' built from that schema and inserted by the command builder.
        objDataAdapter = New SqlClient.SqlDataAdapter("Select top 1 * from Elektr_Dossier_ZIP where Elektr_Dossier_ZIPnr=-1", objConnection)
        Dim objCommandBuilder As SqlClient.SqlCommandBuilder
        objCommandBuilder = New SqlClient.SqlCommandBuilder(objDataAdapter)     ' needed for insert of new records

        Dim dsTemp As New DataSet

        ' hier wird das File nach array byte sconvertiert
        Dim aoBytes As Byte()
        ' OpenOrCreate creates an empty file if none exists. Its Length of 0 then makes ReDim(-1)
        ' an empty array, so an empty blob is stored.
        Dim oFStream As New System.IO.FileStream(Filename, IO.FileMode.OpenOrCreate, IO.FileAccess.Read)
        ' VB array bounds are inclusive, so a 1024-byte file gives indices 0 to 1023.
        ReDim aoBytes(oFStream.Length - 1)
        oFStream.Read(aoBytes, 0, oFStream.Length)
        oFStream.Close()

        ' Open the connection and fill the Dataset with required data
        Try
            objConnection.ConnectionString = sConnectionString_edoka
            objConnection.Open()
            objDataAdapter.Fill(dsTemp, "docs")
            If dsTemp.Tables(0).Rows.Count = 0 Then
                ' for insert, a new record is added to the Dataset and updated by the CommandBuilder
                Dim rowNew As DataRow
                rowNew = dsTemp.Tables(0).NewRow
                ' Columns are set by position: 1 gets the dossier number, 2 the zip bytes, 3, 6
                ' and 7 the fixed values 0, 1 and 9999, and 4 and 5 the current time. Column 0 is
                ' not set here.
                rowNew(1) = dossiernr
                rowNew(2) = aoBytes
                rowNew(3) = 0
                rowNew(4) = Now
                rowNew(5) = Now
                rowNew(6) = 1
                rowNew(7) = 9999
                dsTemp.Tables(0).Rows.Add(rowNew)
                ' Update runs the INSERT that the command builder derived from the select.
                objDataAdapter.Update(dsTemp, "docs")
            Else
                Dim rowNew As DataRow
                rowNew = dsTemp.Tables(0).Rows(0)
                rowNew(1) = aoBytes
                objDataAdapter.Update(dsTemp, "profil")
            End If
        Catch e As Exception
            objConnection.Close()
            Return False
        End Try

        dsTemp = Nothing
        objDataAdapter = Nothing

        ' Close the Connection
        objConnection.Close()
        objConnection = Nothing
        Return True
    End Function
#End Region

#Region "Zugriffe EDOKA_Doc_Retrival_Job"

    ''' <summary>
    ''' Fnkt 11 is 10 or above, so the generic caller returns a DataTable.
    ''' </summary>
    Public Function Get_Pendente_Jobs()

        Return Exec_sp_edoka_dok_retrival(11)
    End Function

    Public Function Get_DokumentIDs_from_Job(Jobnr As String)
        Return Exec_sp_edoka_dok_retrival(12, Jobnr)
    End Function
    Public Function Update_Jobstatus(Jobnr As String, Status As String)
        Exec_sp_edoka_dok_retrival(4, Jobnr, Status)
    End Function
    Public Function Exec_sp_edoka_dok_retrival(fnkt As Integer, Optional ByVal param1 As String = "", Optional ByVal param2 As String = "", Optional ByVal param3 As String = "", Optional ByVal param4 As String = "", Optional ByVal param5 As String = "", Optional ByVal param6 As String = "", Optional ByVal param7 As String = "", Optional ByVal param8 As String = "", Optional ByVal param9 As String = "")
        Dim cmdtoexecute As SqlCommand = New SqlCommand
        Dim objConnection As SqlConnection = New SqlClient.SqlConnection(sConnectionString_edoka)
        cmdtoexecute.CommandText = "dbo.sp_EDOKA_Dok_Retrival"
        cmdtoexecute.CommandType = CommandType.StoredProcedure
        Dim dtb_docs As New Data.DataTable
        Dim da As New SqlDataAdapter(cmdtoexecute)
        cmdtoexecute.Connection = objConnection

        Try
            ' @fnkt is declared as VarChar, so the integer code is sent as text.
            cmdtoexecute.Parameters.Add(New SqlClient.SqlParameter("@fnkt", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, fnkt))
            cmdtoexecute.Parameters.Add(New SqlClient.SqlParameter("@param1", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, param1))
            cmdtoexecute.Parameters.Add(New SqlClient.SqlParameter("@param2", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, param2))
            cmdtoexecute.Parameters.Add(New SqlClient.SqlParameter("@param3", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, param3))
            cmdtoexecute.Parameters.Add(New SqlClient.SqlParameter("@param4", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, param4))
            cmdtoexecute.Parameters.Add(New SqlClient.SqlParameter("@param5", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, param5))
            cmdtoexecute.Parameters.Add(New SqlClient.SqlParameter("@param6", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, param6))
            cmdtoexecute.Parameters.Add(New SqlClient.SqlParameter("@param7", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, param7))
            cmdtoexecute.Parameters.Add(New SqlClient.SqlParameter("@param8", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, param8))
            cmdtoexecute.Parameters.Add(New SqlClient.SqlParameter("@param9", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, param9))
            cmdtoexecute.Parameters.Add(New SqlClient.SqlParameter("@Retvalue", SqlDbType.VarChar, 255, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, ""))
            objConnection.Open()

            If fnkt < 10 Then
                cmdtoexecute.ExecuteNonQuery()
                ' ToString on a DBNull output gives an empty string.
                Return cmdtoexecute.Parameters("@Retvalue").Value.ToString
            Else
                da.Fill(dtb_docs)
                Return dtb_docs
            End If

        Catch ex As Exception
            MsgBox("Insert_job::" + cmdtoexecute.CommandText + "::" + ex.Message)
            Return ""
        Finally
            ' This connection belongs only to this call and is closed here on every path, unlike
            ' the shared conn_edoka.
            objConnection.Close()
            cmdtoexecute.Dispose()
            da.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Stores the zip file bytes in column 4 of the EDOKA_Doc_Retrival_Job row for JobNr. If no
    ''' such row exists, nothing is written and True is still returned, and file read errors before
    ''' the Try are thrown to the caller.
    ''' </summary>
    Public Function Save_ZipFile_Edoka_doc_Retrival(JobNr As Integer, ByVal Filename As String)
        Dim objConnection As SqlClient.SqlConnection
        objConnection = New SqlClient.SqlConnection
        Dim objDataAdapter As SqlClient.SqlDataAdapter
        ' JobNr is an Integer, so the concatenated text consists only of digits and possibly a
        ' minus sign.
        objDataAdapter = New SqlClient.SqlDataAdapter("Select top 1 * from EDOKA_Doc_Retrival_Job where Jobnr=" + JobNr.ToString, objConnection)
        Dim objCommandBuilder As SqlClient.SqlCommandBuilder
        objCommandBuilder = New SqlClient.SqlCommandBuilder(objDataAdapter)     ' needed for insert of new records

        Dim dsTemp As New DataSet

        ' hier wird das File nach array byte sconvertiert
        Dim aoBytes As Byte()
        Dim oFStream As New System.IO.FileStream(Filename, IO.FileMode.OpenOrCreate, IO.FileAccess.Read)
        ReDim aoBytes(oFStream.Length - 1)
        oFStream.Read(aoBytes, 0, oFStream.Length)
        oFStream.Close()

        ' Open the connection and fill the Dataset with required data
        Try
            ' hier die ConnectionString definieren oder aus einer Ini lesen.
            objConnection.ConnectionString = sConnectionString_edoka
            objConnection.Open()
            objDataAdapter.Fill(dsTemp, "docs")

            ' The command builder needs the table's primary key among the selected columns to
            ' build the UPDATE. Without it, Update throws and the method returns False.
            If dsTemp.Tables(0).Rows.Count <> 0 Then
                ' for update, the changed/edited field values are written to the corresponding columns of the record which were filled be data
                Dim rowNew As DataRow
                rowNew = dsTemp.Tables(0).Rows(0)
                ' Column 4 is chosen by position, so the column order of the job table must stay
                ' fixed.
                rowNew(4) = aoBytes
                objDataAdapter.Update(dsTemp, "docs")
            End If
        Catch e As Exception
            objConnection.Close()
            Return False
        End Try

        dsTemp = Nothing
        objDataAdapter = Nothing

        ' Close the Connection
        objConnection.Close()
        objConnection = Nothing
        Return True
    End Function


#End Region

End Class
