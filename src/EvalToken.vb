' EvalToken holds one element of a parsed expression: a kind tag plus an optional value. ObjStr,
' which ToString also returns, renders that element as SQL text. Constants become literals:
' strings are quoted with their single quotes doubled, and dates are normalised to sortable form.
' Operators, keywords and function openers map to fixed fragments. A caller builds a full clause
' by joining the ObjStr of a token sequence in order.
Option Compare Text
Option Explicit On
Imports System.Globalization
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Friend Class EvalToken
    Public ObjType As EvalObjEnum
    Public ObjVal As Object

    ''' <summary>
    ''' Leaves ObjType at the enum's default and ObjVal as Nothing, so the fields are expected to be
    ''' set afterwards.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(type As EvalObjEnum, Optional value As Object = Nothing)
        ObjType = type
        ObjVal = value
    End Sub

    Public Overrides Function ToString() As String
        Return ObjStr
    End Function

    Public ReadOnly Property ObjStr() As String
        Get
            Select Case ObjType
                Case EvalObjEnum.Complex_Constant
                    ' Complex constants are inserted verbatim, without quoting or escaping.
                    Return CType(ObjVal, String)

                Case EvalObjEnum.Numeric_Constant
                    Return SQLDouble(ObjVal)

                Case EvalObjEnum.String_Constant
                    Dim StrVal As String
                    StrVal = Convert.ToString(ObjVal)
                    ' The length guard keeps the three-character Substring below in range, so a
                    ' string of two or fewer characters always falls through to the N'' form.
                    If StrVal.Length > 2 Then
                        ' Values starting with "<<", "###" or "@@@" get a plain quoted literal
                        ' without the N prefix. Every other string, such as O'Hara, becomes
                        ' N'O''Hara'.
                        If StrVal.Substring(0, 2) = "<<" Then Return "'" & EscapeQuotes(StrVal) & "'"
                        If StrVal.Substring(0, 3) = "###" Or StrVal.Substring(0, 3) = "@@@" Then Return "'" & EscapeQuotes(StrVal) & "'"
                    End If
                    Return "N'" & EscapeQuotes(StrVal) & "'"

                Case EvalObjEnum.Date_Constant
                    ' A value IsDate accepts is written in the "s" pattern, yyyy-MM-ddTHH:mm:ss,
                    ' which does not depend on server culture.
                    If IsDate(ObjVal) Then
                        Return "N'" & CDate(ObjVal).ToString("s") & "'"
                    Else
                        Dim DateVal As Date
                        ' The exact formats are tried month-first, then day-first, then day-first
                        ' with a two-digit year. A string such as 03/04 followed by a four-digit
                        ' year is therefore read as March 4.
                        If Not Date.TryParseExact(CStr(ObjVal), "MM/dd/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, DateVal) Then
                            If Not Date.TryParseExact(CStr(ObjVal), "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, DateVal) Then
                                If Not Date.TryParseExact(CStr(ObjVal), "dd/MM/yy", CultureInfo.InvariantCulture, DateTimeStyles.None, DateVal) Then
                                    ' When no pattern matches, the raw text is still emitted as an
                                    ' escaped N'' literal rather than raising an error.
                                    Return "N'" & EscapeQuotes(CStr(ObjVal)) & "'"
                                End If
                            End If
                        End If
                        Return "N'" & DateVal.ToString("s") & "'"
                    End If

                ' Word operators are padded with spaces so they stay separated from neighbouring
                ' fragments. Symbolic operators are not padded.
                Case EvalObjEnum.AND_Operator : Return " AND "
                Case EvalObjEnum.OR_Operator : Return " OR "
                Case EvalObjEnum.NOT_Operator : Return " NOT "
                Case EvalObjEnum.EXCL_Operator : Return " EXCL "
                Case EvalObjEnum.NE_Operator : Return "<>"
                Case EvalObjEnum.EQ_Operator : Return "="
                Case EvalObjEnum.LT_Operator : Return "<"
                Case EvalObjEnum.LE_Operator : Return "<="
                Case EvalObjEnum.GT_Operator : Return ">"
                Case EvalObjEnum.GE_Operator : Return ">="
                Case EvalObjEnum.LK_Operator : Return " LIKE "
                Case EvalObjEnum.Open_Parenthesis : Return "("
                Case EvalObjEnum.Close_Parenthesis : Return ")"
                Case EvalObjEnum.Null_Keyword : Return " NULL"
                Case EvalObjEnum.IN_Operator : Return " IN "
                Case EvalObjEnum.IS_Operator : Return " IS "
                ' Function tokens emit only the name and the opening parenthesis. The argument
                ' tokens and a Close_Parenthesis token must follow to complete the call.
                Case EvalObjEnum.AVG_Function : Return " AVG("
                Case EvalObjEnum.ABS_Function : Return " ABS("
                Case EvalObjEnum.MIN_Function : Return " MIN("
                Case EvalObjEnum.MAX_Function : Return " MAX("
                Case EvalObjEnum.Count_Function : Return " COUNT("
                Case EvalObjEnum.SUM_Function : Return " SUM("
                Case EvalObjEnum.BETWEEN_Operator : Return " BETWEEN "

                ' Both additive operator kinds share one output symbol, and the subtraction pair
                ' below does the same.
                Case EvalObjEnum.CLIPPER_ADD_Operator,
                     EvalObjEnum.VBA_ADD_Operator : Return "+"

                Case EvalObjEnum.CLIPPER_SUB_Operator,
                      EvalObjEnum.VBA_SUB_Operator : Return "-"

                Case EvalObjEnum.MULT_Operator : Return "*"
                Case EvalObjEnum.DIV_Operator : Return "/"
                Case EvalObjEnum.EXP_Operator : Return "^"
                Case EvalObjEnum.Comma_Token : Return ","
                Case EvalObjEnum.ISNULL_Function : Return " ISNULL("
                Case EvalObjEnum.ROUND_Function : Return " ROUND("
                Case EvalObjEnum.COALESCE_Function : Return " COALESCE("
                ' Boolean constants render as the numbers 0 and 1.
                Case EvalObjEnum.FALSE_Constant : Return " 0"
                Case EvalObjEnum.TRUE_Constant : Return " 1"
                Case EvalObjEnum.MONTH_Function : Return " Month("
                Case EvalObjEnum.YEAR_Function : Return " Year("
                Case EvalObjEnum.DATEPART_Function : Return " DatePart("
                Case EvalObjEnum.DATEADD_Function : Return " DateAdd("
                Case EvalObjEnum.CSTR_Function : Return " CStr("
                Case EvalObjEnum.CLNG_Function : Return " CLng("
                Case EvalObjEnum.CDATE_Function : Return " CDate("
                Case EvalObjEnum.CCUR_Function : Return " CCur("
                Case EvalObjEnum.CDBL_Function : Return " CDbl("
                Case EvalObjEnum.CDEC_Function : Return " CDec("
                Case EvalObjEnum.INT_Function : Return " Int("
                Case EvalObjEnum.ASC_Function : Return " Asc("
                Case EvalObjEnum.ISNUMERIC_Function : Return " IsNumeric("
                Case EvalObjEnum.LTRIM_Function : Return " LTrim("
                Case EvalObjEnum.RTRIM_Function : Return " RTrim("
                Case EvalObjEnum.NOW_Function : Return " Now("
                Case EvalObjEnum.MID_Function : Return " Mid("
                Case EvalObjEnum.FORMAT_Function : Return " Format("
                Case EvalObjEnum.CONVERT_Function : Return " Convert("
                Case EvalObjEnum.LEFT_Function : Return " Left("
                Case EvalObjEnum.RIGHT_Function : Return " Right("
                Case EvalObjEnum.LEN_Function : Return " Len("
                Case EvalObjEnum.DAY_Function : Return " Day("
                Case EvalObjEnum.CAST_Function : Return " Cast("

                ' Any kind not listed renders as an empty string, so it drops silently out of the
                ' joined text.
                Case Else : Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a '...' literal. Nothing is passed
    ''' back unchanged.
    ''' </summary>
    Private Shared Function EscapeQuotes(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

End Class
