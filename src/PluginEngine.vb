Option Explicit On

Namespace Global.PluginMGMT
    ''' <summary>
    ''' Reads the extra table fields of a check's plug-in from its XML file, Plugins\CHECK.xml beside
    ''' the assembly: repeated DBLogging/FieldType (Number, String255 or Text) and DBLogging/FieldName
    ''' nodes, paired in order.
    ''' </summary>
    Public Class PluginEngine
        ''' <summary>
        ''' Row i holds the type in column 0 and the column name in column 1. A check with no file
        ''' has no extra fields, so zero rows.
        ''' </summary>
        Public Function LoadPluginTableFields(ByVal PluginName As String) As String(,)
            Dim FileName As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plugins", PluginName & ".xml")
            If Not System.IO.File.Exists(FileName) Then Return New String(-1, 1) {}
            Dim Doc As New System.Xml.XmlDocument
            Doc.Load(FileName)
            Dim Types() As String = DBLogging.Generic.SearchParameterArray(Doc, "FieldType")
            Dim Names() As String = DBLogging.Generic.SearchParameterArray(Doc, "FieldName")
            Dim Fields(Types.Length - 1, 1) As String
            For Row As Integer = 0 To Types.Length - 1
                Fields(Row, 0) = Types(Row)
                Fields(Row, 1) = Names(Row)
            Next
            Return Fields
        End Function
    End Class
End Namespace
