Imports System.Data.SqlClient
Imports System.Configuration.ConfigurationManager
Imports iContact

Partial Public Module sqlFAMgmtFunctions
  Friend imgAsc As String = "<img src=../images/asc.gif border=0>"
  Friend imgDesc As String = "<img src=../images/desc.gif border=0>"


  ''' <summary>
  ''' Stays 0 unless a DEBUGLEVEL row is found by InitModule.
  ''' </summary>
  Friend DebugLvl As Integer = 0
  ''' <summary>
  ''' Default used when the lookup table has no FACADMINTARGET row.
  ''' </summary>
  Friend OverallFacAdminTarget As String = "{Facility Admin}"
  Friend DTFI As System.Globalization.DateTimeFormatInfo = GetDTFI()

  'initialize any needed variables
  Public Function InitModule(Optional ByRef ErrMsg As String = "") As Boolean
    Dim myAns As Boolean = False
    On Error GoTo InitModuleErr

    LogDir = AppSettings("LogPath")

    'get overall facility admin target
    Dim sqlLkup As String = "SELECT LookupKey, Description FROM tblFALookup WHERE LookupCat = 'AppSettings'"
    Dim dt As New DataTable
    ' Only FACADMINTARGET and DEBUGLEVEL are read, matched case-insensitively. Other keys are
    ' ignored, and with no rows the defaults above stay in place.
    If ExecSQLDR(sqlLkup, dt) > 0 Then
      For Each dr As DataRow In dt.Rows
        Select Case UCase(dr("LookupKey"))
          Case "FACADMINTARGET"
            OverallFacAdminTarget = NZStr(dr("Description"))
          Case "DEBUGLEVEL"
            DebugLvl = NZInt(dr("Description"))
        End Select
      Next
    End If

    ' Both lookups run on every call and replace the module-level mappings and SELECT fragments.
    UserDefineBookingFields = InitUserDefineFields("FBFieldMappings", UserDefineBookingFieldsSelectSQL, "tblFAFacilityBooking.")
    UserDefineFacilityFields = InitUserDefineFields("FMFieldMappings", UserDefineFacilityFieldsSelectSQL, "tblFAFacilities.")

    Return True

' Any error in the steps above jumps here. Steps after the failing one are skipped, and the
' message is appended to what the caller passed in.
InitModuleErr:
    ErrMsg = ErrMsg & "FacAssetMgmt2 InitModule Err " & CStr(Err.Number) & ": " & Err.Description
    Return myAns
  End Function

  'read user define booking field info into hashtable
  '
  'LookupCat = category in tblFALookup
  'SelectSQL = as output, the additional fields (separated by comma) required to be displayed on screen
  'Prefix = prefix of columns name in table (e.g. tblFAFacilityBooking.UDF1)
  '
  'Function returns a hashtable to contain the FieldName ->ColName mapping
  Private Function InitUserDefineFields(LookupCat As String, ByRef SelectSQL As String, Prefix As String) As System.Collections.Hashtable
    Dim ht As New System.Collections.Hashtable
    'get field info (with name mapped to column)

    Dim strSQL As String = "SELECT LookupKey, Description FROM tblFALookup WHERE LookupCat = " & SQLQuotes(LookupCat, DBType.DBStringN) & " ORDER BY DefaultID"
    Dim dt As New DataTable
    Dim FieldName As String = Nothing
    Dim ColName As String = Nothing
    Dim ary As String()
    Dim colList As String = Nothing
    ' SelectSQL is cleared first, so calling this again replaces the columns rather than adding to
    ' them. If there are no mapping rows it stays empty.
    SelectSQL = ""
    If ExecSQLDR(strSQL, dt) > 0 Then
      For Each dr As DataRow In dt.Rows
        FieldName = NZStr(dr("Description"))
        ColName = NZStr(dr("LookupKey"))
        'lookupkey should e a list of column names separated by comma (if just 1 column, just 1 entry).  If multi-col, need
        'to construct a SQL expression to concatenate those columns together

        'check if multiple col
        Dim testInt As Integer
        ' Each value is stored as "colname|" with a trailing pipe, so Split(..., "|", 2) always
        ' gives two parts. UpdateUserDefineFields later puts the field's value after the pipe.
        ht.Add(FieldName, ColName & "|") 'format of hashtable value = colname| 
        If IsNumeric(ColName) Then
          ' A single numeric key such as "3" gives ", tblFAFacilityBooking.UDF3 AS [FieldName]".
          ' Each entry starts with ", " so the result can be appended straight after a caller's
          ' existing column list.
          SelectSQL &= ", " & Prefix & "UDF" & ColName & " AS [" & FieldName & "]"

        Else
          'col list is with range (e.g UDF1-UDF4)

          'get 'real' colName from range given
          ary = Split(ColName, "-")
          colList = ""
          ' A range key such as "1-3" with prefix "tblFAFacilities." builds
          ' ISNULL(tblFAFacilities.UDF1,'')+ISNULL(tblFAFacilities.UDF2,'')+ISNULL(tblFAFacilities.UDF3,'').
          ' ISNULL is needed because in SQL Server one NULL operand makes the whole +
          ' concatenation NULL.
          For testInt = NZInt(ary(0), 0) To NZInt(ary(1), 0)
            colList &= "+ISNULL(" & Prefix & "UDF" & CStr(testInt) & ",'')"
          Next
          ' Drops the leading "+" left by the first pass of the loop.
          colList = Mid(colList, 2)
          SelectSQL &= ", " & colList & " AS [" & FieldName & "]"

        End If
      Next
    End If

    Return ht
  End Function

  'update the hashtable with the dbvalue
  'the dbvalue needs to appended (may also include the fieldLen for DB update)
  Public Function UpdateUserDefineFields(ByRef ht As System.Collections.Hashtable, FieldName As String, Value As String) As Boolean
    ' Nothing converts to False for a Boolean return.
    If ht Is Nothing Then Return Nothing
    Dim myAns As Boolean

    'get info from hashtable
    If ht.ContainsKey(FieldName) Then
      'format of hashtable value = colname|fieldlen

      ht(FieldName) = Split(ht(FieldName), "|")(0) & "|" & Value
      myAns = True
    End If
    ' False when FieldName is not mapped; in that case the table is left unchanged.
    Return myAns
  End Function

  'Add User Define fields to insert SQL statment
  Friend Sub AddInsertUserDefineFields(ByRef ht As System.Collections.Hashtable, ByRef FieldSQL As String, ByRef ValueSQL As String)
    If ht Is Nothing Then Return
    Dim ary() As String
    Dim s As String
    Dim aryColNames() As String
    Dim lstColNames As String
    Dim testInt As Integer

    'get field info from hashtable - row format is fieldname -> colname | value

    For Each s In ht.Keys
      ' Splits into at most two parts, so a value that itself contains "|" stays whole in ary(1).
      ary = Split(ht(s), "|", 2)
      'check if multiCol or single col
      If IsNumeric(ary(0)) Then
        'single col
        AddInsertField(FieldSQL, ValueSQL, ary(1), "UDF" & ary(0), DBType.DBStringN)
      Else
        'need to parse col part.  col range are separated by dash
        aryColNames = Split(ary(0), "-")
        lstColNames = ary(1)
        'keep adding col from 1 until equal to 2nd param in aryCol
        For testInt = NZInt(aryColNames(0), 0) To NZInt(aryColNames(1), 0)
          AddInsertField(FieldSQL, ValueSQL, lstColNames, "UDF" & CStr(testInt), DBType.DBStringN)
          ' Once lstColNames is empty, the counter is moved to the last column of the range. This
          ' ends the loop so the remaining UDF columns are not added.
          If Len(lstColNames) = 0 Then
            'no value, exit out is fine (stops adding unnnecessary space, plus moving cursor to the end of colnames)
            testInt = NZInt(aryColNames(1), 0)
          End If
        Next
      End If
    Next
  End Sub

  'add update udf field
  Friend Sub AddUpdUserDefineFields(ByRef ht As System.Collections.Hashtable, ByRef PartSQL As String)
    If ht Is Nothing Then Return
    Dim ary() As String
    Dim s As String
    Dim aryColNames() As String
    Dim lstColNames As String
    Dim testInt As Integer

    'get field info from hashtable - row format is fieldname -> colname | value
    '(the value has already be sanitized)
    For Each s In ht.Keys
      ary = Split(ht(s), "|", 2)
      'check if multiCol or single col
      If IsNumeric(ary(0)) Then
        'single col
        AddUpdField(PartSQL, ary(1), "UDF" & ary(0), DBType.DBStringN, True)
      Else
        'need to parse col part.  col range are separated by dash
        aryColNames = Split(ary(0), "-")
        lstColNames = ary(1)
        'keep adding col from 1 until equal to 2nd param in aryCol
        For testInt = NZInt(aryColNames(0), 0) To NZInt(aryColNames(1), 0)

          AddUpdField(PartSQL, lstColNames, "UDF" & CStr(testInt), DBType.DBStringN, True)

        Next
      End If
    Next
  End Sub

  Private UserDefineFacilityFieldsSelectSQL As String = ""
  Private UserDefineFacilityFields As System.Collections.Hashtable = Nothing
  Public Function CloneFacilityFields() As System.Collections.Hashtable
    ' Hashtable.Clone is a shallow copy. Callers can set values on their copy with
    ' UpdateUserDefineFields without changing this shared mapping, because strings are replaced,
    ' not modified.
    Return UserDefineFacilityFields.Clone
  End Function
  Public Function GetSelectFacilityFieldsSQL(Optional Prefix As String = "tblFAFacilities.") As String
    Dim myAns As String
    ' Replaces every occurrence of the default table prefix, so a caller using a table alias gets
    ' matching column references.
    If Prefix <> "tblFAFacilities." Then
      myAns = Replace(UserDefineFacilityFieldsSelectSQL, "tblFAFacilities.", Prefix)
    Else
      myAns = UserDefineFacilityFieldsSelectSQL
    End If

    Return myAns
  End Function

  Public Function GetSelectFacilityFieldSQL(FieldName As String, Optional ByRef prefix As String = "tblFAFacilities.", Optional AddAlias As Boolean = True) As String
    Dim myAns As String = Nothing
    Dim ary() As String = Nothing

    ' Returns Nothing when the field is not mapped.
    If UserDefineFacilityFields.ContainsKey(FieldName) Then
      ary = Split(UserDefineFacilityFields(FieldName), "|", 2)
      If IsNumeric(ary(0)) Then
        'single col
        myAns = prefix & "UDF" & ary(0)
      Else
        Dim strList As String
        Dim ary2() As String
        'col list is with range (e.g UDF1-UDF4)

        'get 'real' colName from range given
        ary2 = Split(ary(0), "-")
        strList = ""
        For testInt As Integer = NZInt(ary2(0), 0) To NZInt(ary2(1), 0)
          strList &= "+ISNULL(" & prefix & "UDF" & CStr(testInt) & ",'')"
        Next
        strList = Mid(strList, 2)
        myAns = strList

      End If
      If AddAlias Then
        myAns &= " AS [" & FieldName & "]"
      End If
    End If
    Return myAns
  End Function

  Public Function FacilityFieldWhereSQL(FieldName As String, CompareValue As String, Optional CompareType As CompareTypeName = CompareTypeName.Equal, Optional PreFix As String = "tblFAFacilities.") As String
    ' FieldName is expected to be a mapped key. Unlike GetSelectFacilityFieldSQL, there is no
    ' ContainsKey check here.
    Dim ary() As String = Split(UserDefineFacilityFields(FieldName), "|", 2)

    Dim sym As String = GetCompareSymbol(CompareType)
    ' An unrecognised compare type yields an empty string, so the caller has to leave this
    ' condition out.
    If Len(sym) = 0 Then Return ""

    If IsNumeric(ary(0)) Then
      'single col
      Return PreFix & "UDF" & ary(0) & sym & CompareValue
    Else
      Dim ary2() As String
      Dim strList As String
      'col list is with range (e.g UDF1-UDF4)

      'get 'real' colName from range given
      ary2 = Split(ary(0), "-")
      strList = ""
      For testInt As Integer = NZInt(ary2(0), 0) To NZInt(ary2(1), 0)
        strList &= "+ISNULL(" & PreFix & "UDF" & CStr(testInt) & ",'')"
      Next
      strList = Mid(strList, 2)

      Return strList & sym & CompareValue

    End If

  End Function



  'same as facility functions above, except for the SQL statement builder
  Private UserDefineBookingFieldsSelectSQL As String = ""
  Private UserDefineBookingFields As System.Collections.Hashtable = Nothing
  Public Function CloneBookingFields() As System.Collections.Hashtable
    Return UserDefineBookingFields.Clone
  End Function
  Public Function GetSelectBookingFieldsSQL(Optional Prefix As String = "tblFAFacilityBooking.") As String
    Dim myAns As String
    If Prefix <> "tblFAFacilityBooking." Then
      myAns = Replace(UserDefineBookingFieldsSelectSQL, "tblFAFacilityBooking.", Prefix)
    Else
      myAns = UserDefineBookingFieldsSelectSQL
    End If

    Return myAns
  End Function

  Public Function GetSelectBookingFieldSQL(FieldName As String, Optional ByRef prefix As String = "tblFAFacilityBooking.", Optional AddAlias As Boolean = True) As String
    Dim myAns As String = Nothing
    Dim ary() As String = Nothing

    If UserDefineBookingFields.ContainsKey(FieldName) Then
      ary = Split(UserDefineBookingFields(FieldName), "|", 2)
      If IsNumeric(ary(0)) Then
        'single col
        myAns = prefix & "UDF" & ary(0)
      Else
        Dim strList As String
        Dim ary2() As String
        'col list is with range (e.g UDF1-UDF4)

        'get 'real' colName from range given
        ary2 = Split(ary(0), "-")
        strList = ""
        For testInt As Integer = NZInt(ary2(0), 0) To NZInt(ary2(1), 0)
          strList &= "+ISNULL(" & prefix & "UDF" & CStr(testInt) & ",'')"
        Next
        strList = Mid(strList, 2)
        myAns = strList

      End If
      If AddAlias Then
        myAns &= " AS [" & FieldName & "]"
      End If
    End If
    Return myAns
  End Function

  Public Function BookingFieldWhereSQL(FieldName As String, CompareValue As String, Optional CompareType As CompareTypeName = CompareTypeName.Equal, Optional PreFix As String = "tblFAFacilityBooking.") As String
    ' FieldName is expected to be a mapped key; there is no ContainsKey check, as with
    ' FacilityFieldWhereSQL.
    Dim ary() As String = Split(UserDefineBookingFields(FieldName), "|", 2)

    Dim sym As String = GetCompareSymbol(CompareType)
    If Len(sym) = 0 Then Return ""

    If IsNumeric(ary(0)) Then
      'single col
      Return PreFix & "UDF" & ary(0) & sym & CompareValue
    Else
      Dim ary2() As String
      Dim strList As String
      'col list is with range (e.g UDF1-UDF4)

      'get 'real' colName from range given
      ary2 = Split(ary(0), "-")
      strList = ""
      For testInt As Integer = NZInt(ary2(0), 0) To NZInt(ary2(1), 0)
        strList &= "+ISNULL(" & PreFix & "UDF" & CStr(testInt) & ",'')"
      Next
      strList = Mid(strList, 2)

      Return strList & sym & CompareValue

    End If

  End Function

  ''' <summary>
  ''' Add new asset record.
  ''' </summary>
  ''' <returns>negative if error, otherwise the AssetID</returns>
  Friend Function AddNewAsset(Asset As String, AssetQty As Double, AssetStatus As String, AssetType As String, CanAssign As Boolean, AutoApprove As Boolean, FacilityID As Integer, DateIn As Date, RefDoc As String, LastCheck As Date, Details As String, Target As String, AdminTarget As String) As Int32
    'return negative if error, otherwise the AssetID)
    On Error GoTo Err
    ' The asset is validated before any connection is opened; a failed check returns -1.
    If Not IsValidAsset(Asset, 0) Then Return -1

    Dim sqlConn As New SqlConnection(ConnStr)
    ' SCOPE_IDENTITY in the same batch returns the identity created by this INSERT, which
    ' ExecuteScalar reads as the new AssetID.
    Dim strSQL As String = "INSERT INTO tblFAAssets (Asset, AssetQty, AssetStatus, AssetType, CanAssign, AutoApprove, FacilityID, DateIn, RefDoc, LastCheck, Details, Target, AdminTarget) VALUES (@Asset, @AssetQty, @AssetStatus, @AssetType, @CanAssign, @AutoApprove, @FacilityID, @DateIn, @RefDoc, @LastCheck, @Details, @Target, @AdminTarget); SELECT SCOPE_IDENTITY() AS AssetID;"
    Dim sqlComm As New SqlCommand(strSQL, sqlConn)
    Dim LastID As Int32 = -1

    sqlComm.Parameters.Add(New SqlParameter("@Asset", Asset))
    sqlComm.Parameters.Add(New SqlParameter("@AssetQty", AssetQty))
    sqlComm.Parameters.Add(New SqlParameter("@AssetStatus", AssetStatus))
    sqlComm.Parameters.Add(New SqlParameter("@AssetType", AssetType))
    sqlComm.Parameters.Add(New SqlParameter("@CanAssign", IIf(CanAssign, 1, 0)))
    sqlComm.Parameters.Add(New SqlParameter("@AutoApprove", IIf(AutoApprove, 1, 0)))
    ' A FacilityID of zero or less is stored as NULL.
    sqlComm.Parameters.Add(New SqlParameter("@FacilityID", IIf(FacilityID > 0, FacilityID, DBNull.Value)))
    ' The parameter starts as NULL and is set only when a date was supplied. The default Date
    ' value (Nothing) is below the SQL Server datetime range.
    sqlComm.Parameters.Add(New SqlParameter("@DateIn", DBNull.Value))
    If DateIn <> Nothing Then sqlComm.Parameters("@DateIn").Value = DateIn
    sqlComm.Parameters.Add(New SqlParameter("@RefDoc", RefDoc))
    sqlComm.Parameters.Add(New SqlParameter("@LastCheck", DBNull.Value))
    If LastCheck <> Nothing Then sqlComm.Parameters("@LastCheck").Value = LastCheck
    sqlComm.Parameters.Add(New SqlParameter("@Details", Details))
    sqlComm.Parameters.Add(New SqlParameter("@Target", Target))
    sqlComm.Parameters.Add(New SqlParameter("@AdminTarget", AdminTarget))
    sqlConn.Open()
    LastID = sqlComm.ExecuteScalar
    sqlConn.Close()
Quit:
    If sqlConn IsNot Nothing Then sqlConn.Dispose()
    sqlComm = Nothing
    sqlConn = Nothing
    Return LastID
' Any failure from validation onward returns -1.
Err:
    LastID = -1
    GoTo Quit
  End Function

  ''' <summary>
  ''' Add new asset record.
  ''' </summary>
  Friend Function AddNewAsset2(AssetStatus As String, AssetType As String, CanAssign As Boolean, AutoApprove As Boolean,
        FacilityID As Integer, DateIn As Date, RefDoc As String, LastCheck As Date,
        Item As String, Details As String, Remarks As String, UnitCost As Double, SupplierRoleID As Integer,
        Target As String, AdminTarget As String, Optional AssetQty As Double = 1, Optional ImgID As Integer = -1, Optional ByRef strError As String = Nothing) As Int32
    'return negative if error, otherwise the AssetID)
    Dim LastID As Int32 = 0, strSQL As String, Asset As String = Nothing, ErrMsg As String = ""
    Dim loopCount As Integer = 0
    'asset may already exists in the table, so check and keep generating 
    Do
      Dim fldSQL As String = "", valSQL As String = ""
      ' A fresh asset code is requested on every pass, because the previous code may already exist
      ' in the table.
      Asset = FacAssetKeyGen.FacAssetKeyGen.GetNextAssetCode(DateIn, AssetType, RefDoc)
      AddInsertField(fldSQL, valSQL, Asset, "Asset")
      AddInsertField(fldSQL, valSQL, AssetQty, "AssetQty")
      AddInsertField(fldSQL, valSQL, AssetStatus, "AssetStatus")
      AddInsertField(fldSQL, valSQL, AssetType, "AssetType")
      AddInsertField(fldSQL, valSQL, IIf(CanAssign, 1, 0), "CanAssign")
      AddInsertField(fldSQL, valSQL, IIf(AutoApprove, 1, 0), "AutoApprove")
      AddInsertField(fldSQL, valSQL, FacilityID, "FacilityID")
      AddInsertField(fldSQL, valSQL, DateIn, "DateIn", DBType.DBDate)
      AddInsertField(fldSQL, valSQL, RefDoc, "RefDoc")
      AddInsertField(fldSQL, valSQL, LastCheck, "LastCheck", DBType.DBDateTime)
      AddInsertField(fldSQL, valSQL, Item, "Item")
      AddInsertField(fldSQL, valSQL, Details, "Details")
      AddInsertField(fldSQL, valSQL, Remarks, "Remarks")
      AddInsertField(fldSQL, valSQL, UnitCost, "UnitCost")
      AddInsertField(fldSQL, valSQL, SupplierRoleID, "SupplierRoleID")
      AddInsertField(fldSQL, valSQL, Target, "Target")
      AddInsertField(fldSQL, valSQL, AdminTarget, "AdminTarget")
      AddInsertField(fldSQL, valSQL, ImgID, "ImgID")
      'add createby
      AddInsertField(fldSQL, valSQL, IGWebAppSecure.Main.GetCurrentLoginID, "CreatedBy", DBType.DBNumeric)

      strSQL = "INSERT INTO tblFAAssets (" & fldSQL & ") VALUES(" & valSQL & ");SELECT SCOPE_IDENTITY();"
      ' A NULL or failed result becomes 0, which sends the loop round again with a new code.
      LastID = NZInt(ExecSQLScalar(strSQL), 0)
    Loop Until LastID > 0 OrElse iContact.iContact.IsInfiniteLoop(loopCount, ErrMsg)

    ' The message is appended, keeping any text the caller already had in strError.
    If LastID <= 0 Then strError &= "Error creating asset record.<br>"


    Return LastID
  End Function


  ''' <summary>
  ''' Update just details of asset record
  ''' </summary>
  Friend Function UpdateAssetDetails(AssetID As Integer, Asset As String, AssetQty As Double, AssetStatus As String, AssetType As String, CanAssign As Boolean, AutoApprove As Boolean, FacilityID As Integer, DateIn As Date, RefDoc As String, LastCheck As Date, Details As String, Target As String, AdminTarget As String) As Boolean
    On Error GoTo Err

    ' The asset is validated first; when the check fails, no connection is opened and False is
    ' returned.
    If Not IsValidAsset(Asset, AssetID) Then Return False

    Dim sqlConn As New SqlConnection(ConnStr)
    Dim strSQL As String = "UPDATE tblFAAssets SET Asset=@Asset, AssetQty=@AssetQty, AssetStatus=@AssetStatus, AssetType=@AssetType, CanAssign=@CanAssign, AutoApprove=@AutoApprove, FacilityID=@FacilityID, DateIn=@DateIn, RefDoc=@RefDoc, LastCheck=@LastCheck, Details=@Details, Target=@Target, AdminTarget=@AdminTarget WHERE AssetID=" & AssetID
    Dim sqlComm As New SqlCommand(strSQL, sqlConn)
    Dim myAns As Boolean

    sqlComm.Parameters.Add(New SqlParameter("@Asset", Asset))
    sqlComm.Parameters.Add(New SqlParameter("@AssetQty", AssetQty))
    sqlComm.Parameters.Add(New SqlParameter("@AssetStatus", AssetStatus))
    sqlComm.Parameters.Add(New SqlParameter("@AssetType", AssetType))
    sqlComm.Parameters.Add(New SqlParameter("@CanAssign", IIf(CanAssign, 1, 0)))
    sqlComm.Parameters.Add(New SqlParameter("@AutoApprove", IIf(AutoApprove, 1, 0)))
    ' A FacilityID of zero or less clears the facility link by storing NULL.
    sqlComm.Parameters.Add(New SqlParameter("@FacilityID", IIf(FacilityID > 0, FacilityID, DBNull.Value)))
    sqlComm.Parameters.Add(New SqlParameter("@DateIn", DBNull.Value))
    ' A date left as Nothing writes NULL, the same rule as in AddNewAsset.
    If DateIn <> Nothing Then sqlComm.Parameters("@DateIn").Value = DateIn
    sqlComm.Parameters.Add(New SqlParameter("@RefDoc", RefDoc))
    sqlComm.Parameters.Add(New SqlParameter("@LastCheck", DBNull.Value))
    If LastCheck <> Nothing Then sqlComm.Parameters("@LastCheck").Value = LastCheck
    sqlComm.Parameters.Add(New SqlParameter("@Details", Details))
    sqlComm.Parameters.Add(New SqlParameter("@Target", Target))
    sqlComm.Parameters.Add(New SqlParameter("@AdminTarget", AdminTarget))
    sqlConn.Open()
    ' True only when a row with this AssetID was actually updated.
    myAns = sqlComm.ExecuteNonQuery > 0
    sqlConn.Close()
Quit:
    If sqlConn IsNot Nothing Then sqlConn.Dispose()
    sqlComm = Nothing
    sqlConn = Nothing
    Return myAns
' Any error from validation onward, including a failed connection, returns False.
Err:
    myAns = False
    GoTo Quit

  End Function

End Module
