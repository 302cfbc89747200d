' Stand-in for the PDF forms library (Gnostice.PDFOne), which no registry serves. Its key check stays
' in force: the product holds only a placeholder key, so every PDFDocument refuses its key. Since no
' document can then be made, its other members are the least that compiles.
Imports System.IO

Namespace Gnostice.PDFOne
    Public Enum PDFFormFieldType
        Text
    End Enum

    Public Class PDFFormTextField
        Public Property FieldName As String
        Public Property FieldValue As String
    End Class

    Public Class PDFDocument
        Implements IDisposable

        Public Sub New(ByVal licenseKey As String)
            Throw New UnauthorizedAccessException("PDFOne refuses the license key.")
        End Sub

        Public Sub Load(ByVal stream As Stream)
        End Sub

        Public Function GetAllFormFields(ByVal pageNumber As Integer, ByVal fieldType As PDFFormFieldType) As ArrayList
            Return New ArrayList
        End Function

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
