' Stands in for MLMDBBase.AppBase, the maker's application-base library (cannot be had): the licence
' folder and the licence-file helpers that AppLicense calls.
Imports System.IO
Imports System.IO.Compression

Namespace Global.MLMDBBase.AppBase

    Friend Class CommonPath

        ''' <summary>
        ''' Folder for licence data waiting to be taken up; created on first use.
        ''' </summary>
        Friend Shared ReadOnly Property TempFolder_License As String
            Get
                Dim folder As String = Path.Combine(Path.GetTempPath(), "ZaltaLor", "License")
                Directory.CreateDirectory(folder)
                Return folder
            End Get
        End Property

    End Class

    Friend Module LicenseFiles

        Friend Function LicensePath_Temp(ByVal folder As String) As String
            Return Path.Combine(folder, "License.tmp")
        End Function

        Friend Function LicenseUpdatePath_Temp(ByVal folder As String) As String
            Return Path.Combine(folder, "LicenseUpdate.tmp")
        End Function

        Friend Function LicensePath_1(ByVal folder As String) As String
            Return Path.Combine(folder, "License_1.tmp")
        End Function

        Friend Function ReadLicenseFromFile(ByVal path As String) As Byte()
            Return File.ReadAllBytes(path)
        End Function

        Friend Sub WriteLicenseToFile(ByVal path As String, ByVal data As Byte())
            File.WriteAllBytes(path, data)
        End Sub

        Friend Function Zip(ByVal data As Byte()) As Byte()
            Dim buffer As New MemoryStream()
            Using zipper As New GZipStream(buffer, CompressionMode.Compress)
                zipper.Write(data, 0, data.Length)
            End Using
            Return buffer.ToArray()
        End Function

    End Module

End Namespace
