Partial Public Module GarbeRenXml

End Module
