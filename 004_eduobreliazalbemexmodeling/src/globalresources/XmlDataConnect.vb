Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace globalresources
Public Class XmlDataConnect
    Implements IDataConnect

    ''' <summary>
    ''' A missing file is first created by copying APP_DIR_DEFAULT_SETTINGS_FILE. If neither file
    ''' exists, this throws.
    ''' </summary>
    Public Function Read(path As String) As Object Implements globalresources.IDataConnect.Read
        '---------- WARNING: both save file path and default file path must be identical in structure
        If Not System.IO.File.Exists(path) Then
            If (System.IO.File.Exists(NameList.APP_DIR_DEFAULT_SETTINGS_FILE)) Then
                System.IO.File.Copy(NameList.APP_DIR_DEFAULT_SETTINGS_FILE, path)
            Else
                Throw New Exception("Failed to find default settings file")
            End If
        End If

        Dim xDoc As XDocument = XDocument.Load(path)
        Return xDoc
    End Function
    Public Sub Write(data As Object, path As String) Implements globalresources.IDataConnect.Write
        ' data must be an XDocument or a DataSet (the settings), or this conversion fails.
        Dim xDoc As XDocument = If(TypeOf data Is DataSet, XDocument.Parse(CType(data, DataSet).GetXml()), data)
        xDoc.Save(path)
    End Sub

End Class
End Namespace
