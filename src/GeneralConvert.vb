' Conversions between the terminal's raw bytes and text. An Imports line is resolved from the
' global namespace, so this class stands outside the project's root namespace.
Namespace Global.Velvero.MTMSTools

    Public Class GeneralConvert

        'Returns the text of a reply; requests declare encoding="utf-8", so replies are decoded as UTF-8
        Public Shared Function Bytes2String(ByVal bytes As Byte()) As String
            Return System.Text.Encoding.UTF8.GetString(bytes)
        End Function

    End Class

End Namespace
