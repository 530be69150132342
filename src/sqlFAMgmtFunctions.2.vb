' Reads and writes fixed-asset rows in tblFAAssets and facility rows in tblFAFacilities, with one
' booking lookup in tblFAFacilityBooking. The code uses two styles. Some functions open their own
' SqlConnection and SqlCommand and use On Error labels for cleanup. Others build column lists with
' AddUpdField or AddInsertField and pass the finished SQL text to ExecSQLNonQuery or
' ExecSQLScalar. Facility inserts and updates first call IsValidFacility to reject a duplicate
' name, and asset updates first check the asset code with CheckAssetCode, retrying with generated
' codes when it fails. Lookups return a fallback value such as -1, 0, Nothing or an empty string
' instead of raising.
Imports System.Data.SqlClient
Imports System.Web.UI
Imports JsonFx.Json.Resolvers

Partial Public Module sqlFAMgmtFunctions

    ' -- Updates the asset's details including assignment.
    Friend Function UpdateAssetDetails2(AssetID As Integer, ByVal Asset As String, AssetStatus As String, AssetType As String, CanAssign As Boolean, AutoApprove As Boolean, FacilityID As Integer, DateIn As Date, RefDoc As String, LastCheck As Date, Item As String, Details As String, Remarks As String, UnitCost As Double, SupplierRoleID As Integer, Target As String, AdminTarget As String, Optional AssetQty As Double = 1, Optional ImgID As Integer = -1, Optional ByRef strError As String = Nothing, Optional VerifyOutcome As Boolean = True) As Integer

        ' -- Default is general error.
        Dim lngRecCount As Integer = 0

        ' -- Make sure Asset Code complies with custom format.
        If FacAssetKeyGen.FacAssetKeyGen.CheckAssetCode(Asset, DateIn, AssetType, RefDoc) = True Then
            ' -- Asset Code is compliant.
            Dim strUpdFields As String = ""
            Dim strSQL As String = ""
            ' Each AddUpdField call appends one column assignment to strUpdFields, so the SET list
            ' grows in call order. The DBType argument selects how each value is formatted, and
            ' UpdateAssetLocation and UpdateFacilityDetails2 use the same builder.
            AddUpdField(strUpdFields, Asset, "Asset", DBType.DBStringN, False)
            AddUpdField(strUpdFields, AssetStatus, "AssetStatus", DBType.DBStringN, False)
            AddUpdField(strUpdFields, AssetType, "AssetType", DBType.DBStringN, False)
            ' IIf maps each Boolean to 1 or 0 so the flag is written as a numeric value, for
            ' example CanAssign = True writes 1.
            AddUpdField(strUpdFields, IIf(CanAssign = True, 1, 0), "CanAssign", DBType.DBNumeric, False)
            AddUpdField(strUpdFields, IIf(AutoApprove = True, 1, 0), "AutoApprove", DBType.DBNumeric, False)
            AddUpdField(strUpdFields, FacilityID, "FacilityID", DBType.DBNumeric, False)
            AddUpdField(strUpdFields, DateIn, "DateIn", DBType.DBDate, False)
            AddUpdField(strUpdFields, RefDoc, "RefDoc", DBType.DBStringN, False)
            AddUpdField(strUpdFields, LastCheck, "LastCheck", DBType.DBDateTime, False)
            AddUpdField(strUpdFields, Item, "Item", DBType.DBStringN, False)
            AddUpdField(strUpdFields, Details, "Details", DBType.DBStringN, False)
            AddUpdField(strUpdFields, Remarks, "Remarks", DBType.DBStringN, False)
            AddUpdField(strUpdFields, UnitCost, "UnitCost", DBType.DBNumeric, False)
            AddUpdField(strUpdFields, SupplierRoleID, "SupplierRoleID", DBType.DBNumeric, False)
            AddUpdField(strUpdFields, Target, "Target", DBType.DBStringN, False)
            AddUpdField(strUpdFields, AdminTarget, "AdminTarget", DBType.DBStringN, False)
            AddUpdField(strUpdFields, AssetQty, "AssetQty", DBType.DBNumeric, False)
            AddUpdField(strUpdFields, ImgID, "ImgID", DBType.DBStringN, False)
            ' The modifier is the current login, and the time comes from the database server's
            ' GETDATE(). It is passed as DBFunction so the text is used as an SQL expression, as
            ' the "NULL" capacity value elsewhere in this module also relies on.
            AddUpdField(strUpdFields, IGWebAppSecure.Main.GetCurrentLoginID(), "ModifiedBy", DBType.DBNumeric, False)
            AddUpdField(strUpdFields, "GETDATE()", "ModifiedDate", DBType.DBFunction, False)
            ' The row is matched only by AssetID, and the count from ExecSQLNonQuery becomes the
            ' function's result; a value of 0 or less is treated as failure further down.
            strSQL = "UPDATE tblFAAssets SET " & strUpdFields & " WHERE AssetID = " & modData.SQLQuotes(AssetID, DBType.DBNumeric)

            ' -- Execute SQL statement.
            lngRecCount = ExecSQLNonQuery(strSQL, 240, False, "")

        Else
            ' -- Asset Code is not compliant; retry with the next generated code.
            Dim iRetryTimes = 0
            ' The loop continues while nothing has been updated and IsInfiniteLoop, given the
            ' counter and a limit of 10, has not stopped it. Each pass asks GetNextAssetCode for a
            ' fresh code based on DateIn, AssetType, RefDoc and the rejected code.
            While lngRecCount <= 0 And Not iContact.iContact.IsInfiniteLoop(iRetryTimes, "", 10)
                Dim strNextAssetCode = FacAssetKeyGen.FacAssetKeyGen.GetNextAssetCode(DateIn, AssetType, RefDoc, Asset)
                ' The recursive call runs the CheckAssetCode test again on the new code, so a
                ' generated code that also fails starts another nested retry. VerifyOutcome is
                ' False there so only the outermost call appends the error text, while strError is
                ' still shared ByRef.
                lngRecCount = UpdateAssetDetails2(AssetID, strNextAssetCode, AssetStatus, AssetType, CanAssign, AutoApprove, FacilityID, DateIn, RefDoc, LastCheck, Item, Details, Remarks, UnitCost, SupplierRoleID, Target, AdminTarget, AssetQty, ImgID, strError, False)
            End While
        End If

        ' -- Verify success of the operation.
        If lngRecCount <= 0 And VerifyOutcome = True Then
            ' strError is appended to, not replaced, so a caller can collect several messages.
            ' With VerifyOutcome False a failed count is returned without any message.
            strError &= "Error updating asset record.<br>"
        End If

        ' -- Relay function value.
        Return lngRecCount

    End Function

    ''' <summary>
    ''' Sets only AssetStatus, sent as a SqlParameter, and returns True when at least one row
    ''' changed. An unknown AssetID gives False, and so does any runtime error through ErrorHandler.
    ''' </summary>
    Friend Function UpdateAssetStatus(AssetID As Integer, AssetStatus As String) As Boolean

        ' -- Establish environment.
        On Error GoTo ErrorHandler
        ' The connection is created before the query so the EndRoutine cleanup can close it on
        ' both the normal path and the error path.
        Dim objConn As New SqlClient.SqlConnection(ConnStr)
        Dim objCmd As SqlClient.SqlCommand

        ' -- Prepare SQL statement.
        Dim strSQL As String
        strSQL = "UPDATE tblFAAssets SET " _
               & "AssetStatus=@AssetStatus " _
               & "WHERE AssetID=" & AssetID

        ' -- Set the Command object.
        objCmd = New SqlCommand(strSQL, objConn)

        ' -- Add the parameters to the Parameters collection.
        objCmd.Parameters.Add(New SqlParameter("@AssetStatus", AssetStatus))

        ' -- Execute the SQL statement.
        objConn.Open()
        UpdateAssetStatus = (objCmd.ExecuteNonQuery > 0)
        objConn.Close()

' Normal flow also reaches this label after the explicit Close; calling Close on an already closed
' SqlConnection has no effect, so the cleanup can run on every path.
EndRoutine:
        ' -- Release object pointers.
        If objConn IsNot Nothing Then objConn.Close()
        objCmd = Nothing
        objConn = Nothing
        Exit Function

' Reached only through On Error; it forces the False result and then reuses the EndRoutine
' cleanup.
ErrorHandler:
        UpdateAssetStatus = False
        GoTo EndRoutine

    End Function

    ''' <summary>
    ''' Moves an asset to another facility but refuses a move to the facility it is already in. For
    ''' example, an asset at facility 5 moved to 5 returns False with a message, while a move to 7
    ''' runs the update.
    ''' </summary>
    Public Function UpdateAssetLocation(ByVal AssetID As Integer, ByVal FacilityID As Integer, Optional ByRef strError As String = Nothing) As Boolean

        ' -- Verify if transfer is meaningful.
        If GetAssetLocation(AssetID) = FacilityID Then
            ' -- The Asset is already in the specified facility.
            strError &= GetAssetName(AssetID) & " is already in " & GetFacilityName(FacilityID) & ". No transfer performed.<br>"
            ' Returning here skips the UPDATE, so ModifiedBy and ModifiedDate stay unchanged for a
            ' transfer that would change nothing.
            Return False
        End If

        ' -- Establish environment.
        Dim strUpdFields As String = ""
        Dim strSQL As String = ""

        ' -- Prepare SQL statement.
        AddUpdField(strUpdFields, FacilityID, "FacilityID", DBType.DBNumeric, False)
        ' Only FacilityID and the modification stamp are written; every other column keeps its
        ' value.
        AddUpdField(strUpdFields, IGWebAppSecure.Main.GetCurrentLoginID(), "ModifiedBy", DBType.DBNumeric, False)
        AddUpdField(strUpdFields, "GETDATE()", "ModifiedDate", DBType.DBFunction, False)
        strSQL = "UPDATE tblFAAssets SET " & strUpdFields & " WHERE AssetID = " & modData.SQLQuotes(AssetID, DBType.DBNumeric)

        ' -- Execute the SQL statement.
        If ExecSQLNonQuery(strSQL, 240, False, "") > 0 Then
            ' -- All is well.
            Return True
        Else
            ' The message names the asset through a second lookup. For an AssetID with no row,
            ' GetAssetName returns Nothing, which concatenates as an empty name.
            strError &= "Error updating " & GetAssetName(AssetID) & " location.<br>"
        End If

        ' -- Return a boolean value.
        Return False

    End Function

    ''' <summary>
    ''' Returns the asset's FacilityID, or the NZInt fallback of -1 when the query yields no value.
    ''' UpdateAssetLocation compares its target against this result, so an unknown asset never
    ''' matches a real facility and goes on to the update.
    ''' </summary>
    Public Function GetAssetLocation(ByVal AssetID As Integer) As Integer

        ' -- Prepare SQL statement.
        Dim strSQL As String = "SELECT FacilityID FROM tblFAAssets WHERE AssetID = " & modData.SQLQuotes(AssetID, DBType.DBNumeric)

        ' -- Define return value.
        Return NZInt(ExecSQLScalar(strSQL, 240, False, ""), -1)

    End Function

    ''' <summary>
    ''' Reports whether the Asset code is unused by every row except AssetID. When editing, pass the
    ''' asset's own ID so its current code is not counted as a clash; leave the default 0 for a new
    ''' asset.
    ''' </summary>
    Public Function IsValidAsset(ByVal Asset As String, Optional AssetID As Integer = 0) As Boolean

        ' -- Establish environment.
        On Error GoTo ErrorHandler
        Dim objConn As New SqlClient.SqlConnection(ConnStr)
        Dim objCmd As SqlClient.SqlCommand

        ' -- Prepare SQL statement.
        objCmd = New SqlCommand("SELECT AssetID FROM tblFAAssets WHERE " _
            & "(Asset=" & modData.SQLQuotes(Asset, DBType.DBStringN) & ") AND " _
            & "(AssetID<>" & AssetID & ")", objConn)

        ' -- Execute the SQL statement.
        Dim blnIsValid As Boolean = False
        ' blnIsValid starts False, so an error before the read leaves the function reporting the
        ' code as not valid.
        objConn.Open()
        Dim objRead As SqlDataReader = objCmd.ExecuteReader(CommandBehavior.SingleRow)
        ' SingleRow is enough because any one matching row proves the code is already taken.
        If objRead.Read = False Then blnIsValid = True
        objRead.Close()
        objConn.Close()

' Both the normal path and errors arrive here, so the reader and connection may be closed a second
' time, which has no effect on already closed objects.
ErrorHandler:
        ' -- Release object pointers.
        If objRead IsNot Nothing Then objRead.Close()
        If objConn IsNot Nothing Then objConn.Close()
        objRead = Nothing
        objCmd = Nothing
        objConn = Nothing

        ' -- Return validity.
        Return blnIsValid

    End Function

    ''' <summary>
    ''' Returns the Asset code for the ID. When no row matches or an error occurs, the function
    ''' value is never assigned and stays Nothing.
    ''' </summary>
    Public Function GetAssetName(ByVal AssetID As Integer) As String

        ' -- Establish environment.
        On Error GoTo ErrorHandler
        Dim objConn As New SqlClient.SqlConnection(ConnStr)
        Dim objCmd As SqlClient.SqlCommand

        ' -- Prepare SQL statement.
        objCmd = New SqlCommand("SELECT Asset FROM tblFAAssets WHERE " _
            & "(AssetID=" & AssetID & ")", objConn)

        ' -- Execute the SQL statement.
        objConn.Open()
        Dim objRead As SqlDataReader = objCmd.ExecuteReader(CommandBehavior.SingleRow)
        If objRead.Read = True Then GetAssetName = objRead("Asset")
        objRead.Close()
        objConn.Close()

' The success path falls through this label as well, so there is one shared cleanup.
ErrorHandler:
        If objRead IsNot Nothing Then objRead.Close()
        If objConn IsNot Nothing Then objConn.Close()
        ' -- Release object pointers.
        objRead = Nothing
        objCmd = Nothing
        objConn = Nothing

    End Function

    ''' <summary>
    ''' Looks up the AssetID for an exact Asset code. No match or an error leaves the Integer
    ''' default of 0, and the NZInt fallback of Nothing also becomes 0 for an Integer.
    ''' </summary>
    Public Function GetAssetID(ByVal Asset As String) As Integer

        ' -- Establish environment.
        On Error GoTo ErrorHandler
        Dim objConn As New SqlClient.SqlConnection(ConnStr)
        Dim objCmd As SqlClient.SqlCommand

        ' -- Prepare SQL statement.
        objCmd = New SqlCommand("SELECT AssetID FROM tblFAAssets WHERE " _
            & "(Asset=" & modData.SQLQuotes(Asset, DBType.DBStringN) & ")", objConn)

        ' -- Execute the SQL statement.
        objConn.Open()
        Dim objRead As SqlDataReader = objCmd.ExecuteReader(CommandBehavior.SingleRow)
        If objRead.Read = True Then GetAssetID = NZInt(objRead("AssetID"), Nothing)
        objRead.Close()
        objConn.Close()

ErrorHandler:
        If objRead IsNot Nothing Then objRead.Close()
        If objConn IsNot Nothing Then objConn.Close()
        ' -- Release object pointers.
        objRead = Nothing
        objCmd = Nothing
        objConn = Nothing

    End Function

    ''' <summary>
    ''' Writes the barcode print quantity for one asset and returns True when a row changed; an
    ''' error leaves the default False.
    ''' </summary>
    Friend Function SetAstBarcodePrintQty(AssetID As Integer, BarcodePrintQty As Integer) As Boolean

        ' -- Establish environment.
        On Error GoTo ErrorHandler
        Dim objConn As New SqlClient.SqlConnection(ConnStr)
        Dim objCmd As SqlClient.SqlCommand

        ' -- Prepare SQL statement.
        objCmd = New SqlCommand("UPDATE tblFAAssets SET BarcodePrintQty=" &
                             BarcodePrintQty & " WHERE AssetID=" & AssetID, objConn)

        ' -- Execute the SQL statement.
        objConn.Open()
        SetAstBarcodePrintQty = (objCmd.ExecuteNonQuery > 0)
        objConn.Close()

ErrorHandler:
        If objConn IsNot Nothing Then objConn.Close()
        ' -- Release object pointers.
        objCmd = Nothing
        objConn = Nothing

    End Function

    ''' <summary>
    ''' Resets every positive BarcodePrintQty to 0. Rows already at 0 are skipped, so the result is
    ''' False when there was nothing to clear, as well as on error.
    ''' </summary>
    Friend Function ClearAllAstBarcodePrintQty() As Boolean

        ' -- Establish environment.
        On Error GoTo EndRoutine
        Dim objConn As New SqlClient.SqlConnection(ConnStr)
        Dim objCmd As SqlClient.SqlCommand

        ' -- Prepare SQL statement.
        objCmd = New SqlCommand("UPDATE tblFAAssets SET BarcodePrintQty=0 " _
            & "WHERE BarcodePrintQty>0", objConn)

        ' -- Execute the SQL statement.
        objConn.Open()
        ClearAllAstBarcodePrintQty = (objCmd.ExecuteNonQuery > 0)
        objConn.Close()

EndRoutine:
        If objConn IsNot Nothing Then objConn.Close()
        ' -- Release object pointers.
        objCmd = Nothing
        objConn = Nothing

    End Function

    ''' <summary>
    ''' Inserts a facility through parameters and returns the new FacilityID. A duplicate name exits
    ''' before any connection is opened, with the Integer default 0, while a database error returns
    ''' -1.
    ''' </summary>
    Friend Function AddNewFacility(ByVal Facility As String, ByVal FacStatus As String, ByVal FacType As String, ByVal CanAssign As Boolean, ByVal AutoApprove As Boolean,
                                   ByVal Location As String, ByVal LastCheck As Date, ByVal Details As String, ByVal Target As String, ByVal AdminTarget As String) As Integer

        ' -- Establish environment.
        On Error GoTo ErrorHandler
        ' IsValidFacility is called without an ID, so the name is checked against every existing
        ' facility.
        If IsValidFacility(Facility) = False Then Exit Function
        Dim objConn As New SqlClient.SqlConnection(ConnStr)
        Dim objCmd As SqlClient.SqlCommand

        ' -- Prepare SQL statement.
        Dim strSQL As String
        ' The SELECT SCOPE_IDENTITY() in the same batch returns the identity created by this
        ' insert, and ExecuteScalar reads it as the first column of the result.
        strSQL = "INSERT INTO tblFAFacilities (" _
                & "Facility, FacilityStatus, FacilityType, CanAssign, AutoApprove, Location, LastCheck, Details, Target, AdminTarget) VALUES (" _
                & "@Facility, @FacilityStatus, @FacilityType, @CanAssign, @AutoApprove, @Location, @LastCheck, @Details, @Target, @AdminTarget); SELECT SCOPE_IDENTITY() AS FacilityID;"
        objCmd = New SqlCommand(strSQL, objConn)

        ' -- Execute the SQL statement.
        AddNewFacility = -1
        objCmd.Parameters.Add(New SqlParameter("@Facility", Facility))
        objCmd.Parameters.Add(New SqlParameter("@FacilityStatus", FacStatus))
        objCmd.Parameters.Add(New SqlParameter("@FacilityType", FacType))
        objCmd.Parameters.Add(New SqlParameter("@CanAssign", IIf(CanAssign = True, 1, 0)))
        objCmd.Parameters.Add(New SqlParameter("@AutoApprove", IIf(AutoApprove = True, 1, 0)))
        objCmd.Parameters.Add(New SqlParameter("@Location", Location))
        ' LastCheck starts as DBNull and is replaced only when the caller passed a real date. The
        ' #12:00:00 AM# literal equals an unassigned Date, so an empty date is stored as NULL.
        objCmd.Parameters.Add(New SqlParameter("@LastCheck", DBNull.Value))
        If LastCheck <> #12:00:00 AM# Then
            objCmd.Parameters("@LastCheck").Value = LastCheck
        End If
        objCmd.Parameters.Add(New SqlParameter("@Details", Details))
        objCmd.Parameters.Add(New SqlParameter("@Target", Target))
        objCmd.Parameters.Add(New SqlParameter("@AdminTarget", AdminTarget))

        objConn.Open()
        ' The scalar value from the server is converted to Integer on assignment to the function
        ' result.
        AddNewFacility = objCmd.ExecuteScalar
        objConn.Close()

        ' -- Release object pointers.
EndRoutine:
        If objConn IsNot Nothing Then objConn.Close()
        objCmd = Nothing
        objConn = Nothing
        Exit Function

' Any runtime error, including one during the insert, sets the result to -1 before the shared
' cleanup.
ErrorHandler:
        AddNewFacility = -1
        GoTo EndRoutine

    End Function

    ''' <summary>
    ''' Builder-based counterpart of AddNewFacility that also writes Capacity, Owner,
    ''' BookingNotification, CreatedBy and any user-defined fields. It returns -1 for a duplicate
    ''' name and 0 when the insert returns no identity.
    ''' </summary>
    Friend Function AddNewFacility2(ByVal Facility As String, ByVal FacStatus As String, ByVal FacType As String, ByVal CanAssign As Boolean, ByVal AutoApprove As Boolean,
                                    ByVal Location As String, Capacity As Integer, ByVal LastCheck As Date, ByVal Details As String, Owner As Integer, BookingNotification As Boolean,
                                    ByVal Target As String, ByVal AdminTarget As String, Optional ByVal UDFacilityFields As Hashtable = Nothing) As Integer

        Dim strSQL As String
        Dim strInsFields, strInsValues As String

        ' -- Establish environment.
        AddNewFacility2 = -1
        If IsValidFacility(Facility) = False Then Return -1

        ' -- Configure the Fields collection
        Call AddInsertField(strInsFields, strInsValues, Facility, "Facility", DBType.DBStringN)
        Call AddInsertField(strInsFields, strInsValues, FacStatus, "FacilityStatus", DBType.DBStringN)
        Call AddInsertField(strInsFields, strInsValues, FacType, "FacilityType", DBType.DBStringN)
        Call AddInsertField(strInsFields, strInsValues, IIf(CanAssign = True, 1, 0), "CanAssign", DBType.DBNumeric)
        Call AddInsertField(strInsFields, strInsValues, IIf(AutoApprove = True, 1, 0), "AutoApprove", DBType.DBNumeric)
        Call AddInsertField(strInsFields, strInsValues, Location, "Location", DBType.DBStringN)
        ' A Capacity of 0 is stored as NULL. Otherwise the number is pre-formatted through
        ' SQLQuotes, for example 25 becomes its numeric SQL text, and DBFunction keeps either form
        ' as raw SQL.
        Call AddInsertField(strInsFields, strInsValues, IIf(Capacity = 0, "NULL", modData.SQLQuotes(Capacity, DBType.DBNumeric)), "Capacity", DBType.DBFunction)
        Call AddInsertField(strInsFields, strInsValues, LastCheck, "LastCheck", DBType.DBDateTime)
        Call AddInsertField(strInsFields, strInsValues, Details, "Details", DBType.DBStringN)
        Call AddInsertField(strInsFields, strInsValues, Owner, "Owner", DBType.DBNumeric)
        Call AddInsertField(strInsFields, strInsValues, IIf(BookingNotification = True, 1, 0), "BookingNotification", DBType.DBNumeric)
        Call AddInsertField(strInsFields, strInsValues, Target, "Target", DBType.DBStringN)
        Call AddInsertField(strInsFields, strInsValues, AdminTarget, "AdminTarget", DBType.DBStringN)

        ' -- Setup user defined fields.
        Call AddInsertUserDefineFields(UDFacilityFields, strInsFields, strInsValues)
        ' Columns and values grow in step in strInsFields and strInsValues. The user-defined
        ' fields therefore receive both lists, so each name stays aligned with its value before
        ' CreatedBy is added.
        Call AddInsertField(strInsFields, strInsValues, IGWebAppSecure.Main.GetCurrentLoginID(), "CreatedBy", DBType.DBStringN)


        ' -- Prepare SQL statement.
        strSQL = "INSERT INTO tblFAFacilities (" & strInsFields & ") VALUES (" & strInsValues & "); SELECT SCOPE_IDENTITY() AS FacilityID;"
        ' NZInt turns an insert that returns no identity into 0.
        Return NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0)

    End Function

    ''' <summary>
    ''' Parameterized update of the core facility columns. Passing FacilityID to IsValidFacility
    ''' excludes this facility's own row, so keeping the same name is allowed, while taking another
    ''' facility's name returns False without touching the database.
    ''' </summary>
    Friend Function UpdateFacilityDetails(FacilityID As Integer, Facility As String, FacStatus As String, FacType As String, CanAssign As Boolean, AutoApprove As Boolean,
                                          Location As String, LastCheck As Date, Details As String, Target As String, AdminTarget As String) As Boolean

        ' -- Establish environment.
        On Error GoTo ErrorHandler
        If IsValidFacility(Facility, FacilityID) = False Then Exit Function
        Dim objConn As New SqlClient.SqlConnection(ConnStr)
        Dim objCmd As SqlClient.SqlCommand

        ' -- Prepare SQL statement.
        Dim strSQL As String
        strSQL = "UPDATE tblFAFacilities SET " _
               & "Facility=@Facility, " _
               & "FacilityStatus=@FacilityStatus, " _
               & "FacilityType=@FacilityType, " _
               & "CanAssign=@CanAssign, " _
               & "AutoApprove=@AutoApprove, " _
               & "Location=@Location, " _
               & "LastCheck=@LastCheck, " _
               & "Details=@Details, " _
               & "Target=@Target, " _
               & "AdminTarget=@AdminTarget " _
               & "WHERE FacilityID=" & FacilityID
        objCmd = New SqlCommand(strSQL, objConn)

        ' -- Execute the SQL statement.
        objCmd.Parameters.Add(New SqlParameter("@Facility", Facility))
        objCmd.Parameters.Add(New SqlParameter("@FacilityStatus", FacStatus))
        objCmd.Parameters.Add(New SqlParameter("@FacilityType", FacType))
        objCmd.Parameters.Add(New SqlParameter("@CanAssign", IIf(CanAssign = True, 1, 0)))
        objCmd.Parameters.Add(New SqlParameter("@AutoApprove", IIf(AutoApprove = True, 1, 0)))
        objCmd.Parameters.Add(New SqlParameter("@Location", Location))
        objCmd.Parameters.Add(New SqlParameter("@LastCheck", DBNull.Value))
        ' Same rule as in AddNewFacility: an unassigned Date sets LastCheck to NULL.
        If LastCheck <> #12:00:00 AM# Then
            objCmd.Parameters("@LastCheck").Value = LastCheck
        End If
        objCmd.Parameters.Add(New SqlParameter("@Details", Details))
        objCmd.Parameters.Add(New SqlParameter("@Target", Target))
        objCmd.Parameters.Add(New SqlParameter("@AdminTarget", AdminTarget))

        objConn.Open()
        UpdateFacilityDetails = (objCmd.ExecuteNonQuery > 0)
        objConn.Close()

        ' -- Release object pointers.
ErrorHandler:
        ' Both the success path and the error path end here; on error the function keeps its
        ' default False.
        If objConn IsNot Nothing Then objConn.Close()
        objCmd = Nothing
        objConn = Nothing

    End Function

    ''' <summary>
    ''' Builder-based counterpart of UpdateFacilityDetails. It also writes Capacity, Owner,
    ''' BookingNotification, user-defined fields and the ModifiedBy/ModifiedDate stamp, and returns
    ''' False for a name used by another facility.
    ''' </summary>
    Friend Function UpdateFacilityDetails2(FacilityID As Integer, ByVal Facility As String, ByVal FacStatus As String, ByVal FacType As String, ByVal CanAssign As Boolean, ByVal AutoApprove As Boolean,
                                          ByVal Location As String, Capacity As Integer, ByVal LastCheck As Date, ByVal Details As String, Owner As Integer, BookingNotification As Boolean,
                                           ByVal Target As String, ByVal AdminTarget As String, Optional ByVal UDFacilityFields As Hashtable = Nothing) As Boolean

        ' -- Establish environment.
        If IsValidFacility(Facility, FacilityID) = False Then Return False
        Dim strSQL, strUpdFields As String

        Call AddUpdField(strUpdFields, Facility, "Facility", DBType.DBStringN, False)
        Call AddUpdField(strUpdFields, FacStatus, "FacilityStatus", DBType.DBStringN, False)
        Call AddUpdField(strUpdFields, FacType, "FacilityType", DBType.DBStringN, False)
        Call AddUpdField(strUpdFields, IIf(CanAssign = True, 1, 0), "CanAssign", DBType.DBNumeric, False)
        Call AddUpdField(strUpdFields, IIf(AutoApprove = True, 1, 0), "AutoApprove", DBType.DBNumeric, False)
        Call AddUpdField(strUpdFields, Location, "Location", DBType.DBStringN, False)
        ' As in AddNewFacility2, a Capacity of 0 sets the column to NULL.
        Call AddUpdField(strUpdFields, IIf(Capacity = 0, "NULL", modData.SQLQuotes(Capacity, DBType.DBNumeric)), "Capacity", DBType.DBFunction, False)
        Call AddUpdField(strUpdFields, LastCheck, "LastCheck", DBType.DBDateTime, False)
        Call AddUpdField(strUpdFields, Details, "Details", DBType.DBStringN, False)
        Call AddUpdField(strUpdFields, Owner, "Owner", DBType.DBNumeric, False)
        Call AddUpdField(strUpdFields, IIf(BookingNotification = True, 1, 0), "BookingNotification", DBType.DBNumeric, False)
        Call AddUpdField(strUpdFields, Target, "Target", DBType.DBStringN, False)
        Call AddUpdField(strUpdFields, AdminTarget, "AdminTarget", DBType.DBStringN, False)
        Call AddUpdUserDefineFields(UDFacilityFields, strUpdFields)
        Call AddUpdField(strUpdFields, IGWebAppSecure.Main.GetCurrentLoginID(), "ModifiedBy", DBType.DBStringN, False)
        Call AddUpdField(strUpdFields, "GETDATE()", "ModifiedDate", DBType.DBFunction, False)

        ' -- Prepare SQL statement.
        strSQL = "UPDATE tblFAFacilities SET " & strUpdFields & " WHERE FacilityID=" & FacilityID
        ' True only when ExecSQLNonQuery reports at least one affected row.
        UpdateFacilityDetails2 = (ExecSQLNonQuery(strSQL, 240, False, "") > 0)

    End Function

    ''' <summary>
    ''' Same uniqueness test as IsValidAsset, applied to facility names. It returns True when no
    ''' other facility has the name, and False on any error because blnIsValid starts False.
    ''' </summary>
    Public Function IsValidFacility(ByVal Facility As String, Optional ByVal FacilityID As Integer = 0) As Boolean

        ' -- Establish environment.
        On Error GoTo ErrorHandler
        Dim objConn As New SqlClient.SqlConnection(ConnStr)
        Dim objCmd As SqlClient.SqlCommand

        ' -- Prepare SQL statement.
        objCmd = New SqlCommand("SELECT FacilityID FROM tblFAFacilities WHERE " _
            & "(Facility=" & modData.SQLQuotes(Facility, DBType.DBStringN) & ") AND " _
            & "(FacilityID<>" & FacilityID & ")", objConn)

        ' -- Execute the SQL statement.
        Dim blnIsValid As Boolean = False
        objConn.Open()
        Dim objRead As SqlDataReader = objCmd.ExecuteReader(CommandBehavior.SingleRow)
        If objRead.Read = False Then blnIsValid = True
        objRead.Close()
        objConn.Close()

        ' -- Release object pointers.
ErrorHandler:
        If objRead IsNot Nothing Then objRead.Close()
        If objConn IsNot Nothing Then objConn.Close()
        objRead = Nothing
        objCmd = Nothing
        objConn = Nothing

        ' -- Return validity.
        Return blnIsValid

    End Function

    ''' <summary>
    ''' Returns the facility name, or an empty string through the NZStr fallback when no row is
    ''' found.
    ''' </summary>
    Public Function GetFacilityName(FacilityID As Integer) As String

        ' -- Prepare SQL statement.
        Dim strSQL As String = "SELECT Facility FROM tblFAFacilities WHERE FacilityID=" & FacilityID

        ' -- Execute the SQL statement.
        Return modData.NZStr(ExecSQLScalar(strSQL, 240, False, ""), "")

    End Function

    ''' <summary>
    ''' Returns the FacilityID for an exact facility name, or 0 when none matches.
    ''' </summary>
    Public Function GetFacilityID(ByVal Facility As String) As Integer

        ' -- Prepare SQL statement.
        Dim strSQL As String = "SELECT FacilityID FROM tblFAFacilities WHERE Facility=" & modData.SQLQuotes(Facility, DBType.DBStringN)

        ' -- Execute the SQL statement.
        Return NZInt(ExecSQLScalar(strSQL, 240, False, ""), Nothing)

    End Function

    ''' <summary>
    ''' Reads the facility that a booking belongs to from tblFAFacilityBooking, returning 0 when the
    ''' booking ID has no row.
    ''' </summary>
    Public Function GetFacilityBooking_FacilityID(FacilityBookingID As Integer) As Integer

        ' -- Prepare SQL statement.
        Dim strSQL As String = "SELECT FacilityID FROM tblFAFacilityBooking WHERE FacilityBookingID=" & FacilityBookingID

        ' -- Execute the SQL statement.
        Return NZInt(ExecSQLScalar(strSQL, 240, False, ""), Nothing)

    End Function

    ''' <summary>
    ''' Facility counterpart of SetAstBarcodePrintQty: True when one row's quantity was written,
    ''' False on no match or error.
    ''' </summary>
    Friend Function SetFacBarcodePrintQty(ByVal FacilityID As Integer, BarcodePrintQty As Integer) As Boolean

        ' -- Establish environment.
        On Error GoTo ErrorHandler
        Dim objConn As New SqlClient.SqlConnection(ConnStr)
        Dim objCmd As SqlClient.SqlCommand

        ' -- Prepare SQL statement.
        objCmd = New SqlCommand("UPDATE tblFAFacilities SET BarcodePrintQty=" &
                             BarcodePrintQty & " WHERE FacilityID=" & FacilityID, objConn)

        ' -- Execute the SQL statement.
        objConn.Open()
        SetFacBarcodePrintQty = (objCmd.ExecuteNonQuery > 0)
        objConn.Close()

ErrorHandler:
        If objConn IsNot Nothing Then objConn.Close()
        ' -- Release object pointers.
        objCmd = Nothing
        objConn = Nothing

    End Function

    ''' <summary>
    ''' Facility counterpart of ClearAllAstBarcodePrintQty, returning False when no facility had a
    ''' positive quantity or when an error occurs.
    ''' </summary>
    Friend Function ClearAllFacBarcodePrintQty() As Boolean

        ' -- Establish environment.
        On Error GoTo EndRoutine
        Dim objConn As New SqlClient.SqlConnection(ConnStr)
        Dim objCmd As SqlClient.SqlCommand

        ' -- Prepare SQL statement.
        objCmd = New SqlCommand("UPDATE tblFAFacilities SET BarcodePrintQty=0 " _
            & "WHERE BarcodePrintQty>0", objConn)

        ' -- Execute the SQL statement.
        objConn.Open()
        ClearAllFacBarcodePrintQty = (objCmd.ExecuteNonQuery > 0)
        objConn.Close()

EndRoutine:
        If objConn IsNot Nothing Then objConn.Close()
        ' -- Release object pointers.
        objCmd = Nothing
        objConn = Nothing

    End Function

    ''' <summary>
    ''' Checks whether the current login appears in this facility's AdminTarget, using the condition
    ''' that GenerateRecipientQueryStringForLoginID builds for that column. The query returns the ID
    ''' only when both conditions hold; otherwise the fallback 0 does not equal a nonzero FacilityID
    ''' and the result is False.
    ''' </summary>
    Public Function IsFacilityAdmin(ByVal FacilityID As Integer) As Boolean

        ' -- Prepare SQL statement.
        Dim strSQL As String = "SELECT FacilityID FROM tblFAFacilities" _
                             & " WHERE FacilityID = " & modData.SQLQuotes(FacilityID, DBType.DBNumeric) _
                             & " AND " & IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID(), "AdminTarget")

        ' -- Return a Boolean value.
        Return modData.NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0) = FacilityID

    End Function

End Module
'================================================= FacAssetMgmt END =================================================
