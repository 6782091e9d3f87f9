' Orders FileInfo objects by last write time, oldest first when used to sort. Equal times compare
' as 0, and any object that is not a FileInfo fails the cast.
Imports System
Imports System.Web
Imports System.Collections
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.IO

<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class FileTimestampComparer
    Implements IComparer

    Function Compare(ByVal x As [Object], ByVal y As [Object]) As Integer Implements IComparer.Compare
        Dim f1 As System.IO.FileInfo = CType(x, FileInfo)
        Dim f2 As System.IO.FileInfo = CType(y, FileInfo)
        Return Date.Compare(f1.LastWriteTime, f2.LastWriteTime)
    End Function

End Class
