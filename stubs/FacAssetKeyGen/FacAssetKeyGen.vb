' Stand-in for FacAssetKeyGen.FacAssetKeyGen: asset code numbering, TYPE-yyMM[-REF]-NNNN from the asset's type, date-in and reference document.
Imports System.Text.RegularExpressions

Namespace FacAssetKeyGen
    Public Module FacAssetKeyGen
        ''' <summary>
        ''' The code's fixed part: the type's letters and digits in upper case ("AST" when none), the year and month
        ''' of DateIn, and up to 6 letters/digits of RefDoc when it has any; e.g. "CAM-2412-PO123-".
        ''' </summary>
        Private Function Prefix(DateIn As Date, AssetType As String, RefDoc As String) As String
            Dim clean = Function(s As String) Regex.Replace(If(s, ""), "[^A-Za-z0-9]", "").ToUpperInvariant()
            Dim t = clean(AssetType)
            If t = "" Then t = "AST"
            Dim r = clean(RefDoc)
            If r.Length > 6 Then r = r.Substring(0, 6)
            Return t & "-" & DateIn.ToString("yyMM") & "-" & If(r = "", "", r & "-")
        End Function

        ''' <summary>
        ''' The next code for the prefix: one above the highest number stored in tblFAAssets.Asset under that prefix,
        ''' and above Asset (the code being replaced) when that has the prefix, so Asset itself is never returned.
        ''' </summary>
        Public Function GetNextAssetCode(DateIn As Date, AssetType As String, RefDoc As String, Optional Asset As String = "") As String
            Dim p = Prefix(DateIn, AssetType, RefDoc)
            Dim pattern As New Regex("^" & Regex.Escape(p) & "(\d+)$", RegexOptions.IgnoreCase)
            Dim maxNo As Integer = 0
            For Each r As DataRow In Query("SELECT Asset FROM tblFAAssets WHERE Asset LIKE @p", "@p", p & "%").Rows
                Dim m = pattern.Match(If(IsDBNull(r(0)), "", CStr(r(0))))
                If m.Success Then maxNo = Math.Max(maxNo, CInt(m.Groups(1).Value))
            Next
            Dim own = pattern.Match(If(Asset, ""))
            If own.Success Then maxNo = Math.Max(maxNo, CInt(own.Groups(1).Value))
            Return p & (maxNo + 1).ToString("0000")
        End Function

        ''' <summary>Whether Asset has the prefix for that date, type and reference followed by a 4-or-more-digit number.</summary>
        Public Function CheckAssetCode(Asset As String, DateIn As Date, AssetType As String, RefDoc As String) As Boolean
            Return Regex.IsMatch(If(Asset, ""), "^" & Regex.Escape(Prefix(DateIn, AssetType, RefDoc)) & "\d{4,}$", RegexOptions.IgnoreCase)
        End Function
    End Module
End Namespace
