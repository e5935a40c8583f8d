' Stand-in for the host's Outlook drag-and-drop reader (ISH.DragDrop.OutlookDataObject): reads the file names of a
' dropped FileGroupDescriptor (ANSI or Unicode FILEDESCRIPTOR records) and the dropped file contents. Through WPF's
' IDataObject only the first file's contents can be had (there is no COM lindex here); other indexes give Nothing.
Namespace ISH.DragDrop

    Public Class OutlookDataObject

        Private Const DescriptorHeader As Integer = 72
        Private ReadOnly m_Data As System.Windows.IDataObject

        Public Sub New(data As System.Windows.IDataObject)
            m_Data = data
        End Sub

        Public Function GetData(format As String) As Object
            Return GetData(format, 0)
        End Function

        ''' <summary>"FileGroupDescriptor(W)": the file names; "FileContents": the contents of the file at that index.</summary>
        Public Function GetData(format As String, index As Integer) As Object
            If format.StartsWith("FileGroupDescriptor") Then
                Dim unicode = m_Data.GetDataPresent("FileGroupDescriptorW")
                Dim stream = DirectCast(m_Data.GetData(If(unicode, "FileGroupDescriptorW", "FileGroupDescriptor")), IO.MemoryStream)
                Dim bytes = stream.ToArray
                Dim size = DescriptorHeader + If(unicode, 520, 260)
                Return Enumerable.Range(0, BitConverter.ToInt32(bytes, 0)).Select(
                    Function(i) If(unicode, Text.Encoding.Unicode.GetString(bytes, 4 + i * size + DescriptorHeader, 520), Text.Encoding.Default.GetString(bytes, 4 + i * size + DescriptorHeader, 260)).TrimEnd(ChrW(0))).ToArray
            End If
            If format = "FileContents" Then Return If(index = 0, m_Data.GetData("FileContents"), Nothing)
            Return m_Data.GetData(format)
        End Function

    End Class

End Namespace
