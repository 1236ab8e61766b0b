Imports System.ComponentModel
Imports System.Globalization
Imports System.Drawing.Design
Imports System.Text

Namespace TelroVik.Configuration
    ''' <summary>
    ''' Implements a TypeConverter that converts
    ''' strings to password strings.
    ''' </summary>
    Public Class PasswordTypeConverter
        Inherits TypeConverter

        ''' <summary>
        ''' Returns whether this converter can convert an object of the 
        ''' given type to the type of this converter, using the specified 
        ''' context.
        ''' </summary>
        ''' <param name="context">An ITypeDescriptorContext that provides 
        ''' a format context.</param>
        ''' <param name="sourceType">A Type that represents the type
        ''' you want to convert from.</param>
        ''' <returns>(True if this converter can perform the conversion;
        ''' otherwise, False.</returns>
        Public Overrides Function CanConvertFrom(ByVal Context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
            ' Only strings are accepted, because the stored form is hex text.
            If sourceType Is GetType(String) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns whether this converter can convert the object to the 
        ''' specified type, using the specified context.
        ''' </summary>
        ''' <param name="context">An ITypeDescriptorContext that provides 
        ''' a format context.</param>
        ''' <param name="destinationType">A Type that represents
        ''' the type you want to convert to.</param>
        ''' <returns>True if this converter can perform the conversion;
        ''' otherwise, false.</returns>
        Public Overrides Function CanConvertTo(ByVal Context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            If destinationType Is GetType(String) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Converts the given object to the type of this converter, using
        ''' the specified context and culture information.
        ''' </summary>
        ''' <param name="context">An ITypeDescriptorContext that provides
        ''' a format context.</param>
        ''' <param name="culture">The CultureInfo to use as the current culture.</param>
        ''' <param name="value">The object to convert.</param>
        ''' <returns>An Object that represents the converted value.</returns>
        ''' <remarks>This implementation takes strings and returns the
        ''' password-character version of the given string.</remarks>
        Public Overrides Function ConvertFrom(ByVal Context As System.ComponentModel.ITypeDescriptorContext, ByVal Culture As System.Globalization.CultureInfo, ByVal Value As Object) As Object
            ' Decodes hex pairs into ASCII text: "4142" becomes bytes 0x41 and 0x42, giving "AB".
            ' Any failure lands in the Catch and returns the input unchanged, whether a Nothing
            ' value, a non-hex pair or an odd length.
            Try
                Dim Now As String = TryCast(Value, String)
                ' For an odd length, Length \ 2 leaves no room for the last digit. The loop then
                ' calls Substring past the end, which throws into the Catch.
                Dim ABytes(0 To Now.Length \ 2 - 1) As Byte
                Dim I As Integer
                For I = 0 To Now.Length - 1 Step 2
                    Dim B As String
                    B = Now.Substring(I, 2)

                    ABytes(I \ 2) = Byte.Parse(B, NumberStyles.HexNumber)
                Next
                ' Bytes above 0x7F decode as "?" under ASCII.
                Return System.Text.Encoding.ASCII.GetString(ABytes)
            Catch
                Return Value
            End Try
        End Function

        ''' <summary>
        ''' Converts the given object to the type of this converter, using 
        ''' the specified context and culture information.
        ''' </summary>
        ''' <param name="context">An ITypeDescriptorContext that provides 
        ''' a format context.</param>
        ''' <param name="culture">A CultureInfo object. If a null reference
        ''' (Nothing in Visual Basic) is passed, the current culture
        ''' is assumed.</param>
        ''' <param name="value">The Object to convert.</param>
        ''' <param name="destinationType">The Type to convert the object to.</param>
        ''' <returns>An Object that represents the converted value.</returns>
        ''' <remarks>Attempts to return the exact string (ie, password) that
        ''' was given.</remarks>
        Public Overrides Function ConvertTo(ByVal Context As System.ComponentModel.ITypeDescriptorContext, ByVal Culture As System.Globalization.CultureInfo, ByVal Value As Object, ByVal destinationType As System.Type) As Object
            ' destinationType is not consulted, so the result is always a string. Characters
            ' outside ASCII become "?" before encoding.
            Dim ABytes() As Byte = System.Text.Encoding.ASCII.GetBytes(TryCast(Value, String))

            Dim Result As String
            Result = ""
            For Each b As Byte In ABytes
                ' Each byte is written as lowercase hex, so "AB" gives "4142".
                Result = Result & b.ToString("x")
            Next
            Return Result
        End Function

    End Class
End Namespace
