''' <summary>File helper of ClassSpiNand; it only creates it.</summary>
Friend Class ClassFile
End Class
