Imports System.Windows.Media.Imaging

''' <summary>
''' The program's resources by name. The SQL texts behind the statement ids are not part of the
''' program: the id itself is the statement (the stored procedure of that name), as 004's ResCode
''' sends it. UI text comes from the skin's string resource, the key itself where it has none.
''' </summary>
Public Class ResCode

    ''' <summary>
    ''' The statement for sIdentifier, with %01, %02, ... replaced by sValues in order (single
    ''' quotes doubled).
    ''' </summary>
    Public Shared Function GetSQLStatement(ByVal sIdentifier As String, ByVal ParamArray sValues As String()) As String
        Dim sSQL As String
        Dim sValue As String
        Dim nCount As Integer
        Dim sPlaceholder As String

        If String.IsNullOrEmpty(sIdentifier) = True Then
            Return ""
        End If

        sSQL = sIdentifier

        'Replace Placeholder Values
        For nCount = sValues.Length To 1 Step -1
            sValue = sValues(nCount - 1)
            If String.IsNullOrEmpty(sValue) = True Then
                sValue = ""
            End If
            'Escape the single quote comparators
            sValue = sValue.Replace("'", "''")

            sPlaceholder = Right("00" & nCount.ToString, 2)
            sSQL = sSQL.Replace("%" & sPlaceholder, sValue)
        Next

        Return sSQL
    End Function

    ''' <summary>
    ''' The text for sKey with its %01, %02, ... filled from oValues, which callers pass as text or as
    ''' other values (shown as text).
    ''' </summary>
    Public Shared Function GetResourceString(ByVal sKey As String, ByVal ParamArray oValues As Object()) As String
        Return KHSkins.KHSkin.GetResourceString(sKey, Array.ConvertAll(oValues, Function(o) If(o Is Nothing, Nothing, o.ToString)))
    End Function

    ''' <summary>
    ''' The program's image sName (Resources/Images/sName.png); one set of images serves every
    ''' culture.
    ''' </summary>
    Public Shared Function GetPNGBitmapImage(ByVal sName As String, ByVal sCulture As String) As BitmapImage
        Return New BitmapImage(New Uri("pack://application:,,,/DorreRa;component/Resources/Images/" & sName & ".png", UriKind.Absolute))
    End Function

End Class
