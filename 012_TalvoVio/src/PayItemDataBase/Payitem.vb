Imports Autodesk.AutoCAD.DatabaseServices

Namespace Global.PayItemDataBase
    ''' <summary>
    ''' A pay item from the pay item database: its attributes, and the XData that marks a drawn
    ''' object as an instance of it.
    ''' </summary>
    Public Class Payitem
        Public Property Attributes As New Attributes

        ''' <summary>
        ''' The item under the PELTELINEntityManager application as "key=value" strings, the way the
        ''' entity manager reads them back.
        ''' </summary>
        Public Function ResultBuffer() As ResultBuffer
            Return New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, TalvoVio.XData.RegAppName),
                                    New TypedValue(DxfCode.ExtendedDataAsciiString, "PayItem=" & Attributes.Id),
                                    New TypedValue(DxfCode.ExtendedDataAsciiString, "Description=" & Attributes.Description),
                                    New TypedValue(DxfCode.ExtendedDataAsciiString, "Layer=" & Attributes.Layer))
        End Function
    End Class
End Namespace
