''' <summary>
''' ACT3Serializer and DataHasher.
''' </summary>
Public Class SerializerTests

    <Fact>
    Public Sub DataContractAndXmlRoundTrips()
        Dim value As New BusinessEntities.ConnectionString With {.Host = "db", .Port = "5432", .Encrypt = True}
        ' Text from the generic SerializeObject is read by both DeserializeDataContract overloads,
        ' while the generic DeserializeObject gives Nothing for it.
        Dim xml = ACT3Serializer.SerializeObject(Of BusinessEntities.ConnectionString)(value)
        Dim back As BusinessEntities.ConnectionString = ACT3Serializer.DeserializeDataContract(Of BusinessEntities.ConnectionString)(xml)
        Assert.Equal("db", back.Host)
        Assert.True(back.Encrypt)
        Assert.Equal("5432", CType(ACT3Serializer.DeserializeDataContract(xml, GetType(BusinessEntities.ConnectionString)), BusinessEntities.ConnectionString).Port)

        Dim plain = ACT3Serializer.SerializeObjectXML(value)
        Assert.Equal("db", ACT3Serializer.DeserializeObject(Of BusinessEntities.ConnectionString)(plain).Host)
        ' Unlike the generic overload, SerializeObject with a Type argument produces text that
        ' DeserializeObject with a Type argument reads back.
        Assert.Equal("db", CType(ACT3Serializer.DeserializeObject(ACT3Serializer.SerializeObject(value, value.GetType()), value.GetType()), BusinessEntities.ConnectionString).Host)
        ' Text of the other family, and empty text, give Nothing.
        Assert.Null(ACT3Serializer.DeserializeObject(Of BusinessEntities.ConnectionString)(xml))
        Assert.Null(ACT3Serializer.DeserializeObject(Of BusinessEntities.ConnectionString)(""))
    End Sub

    <Fact>
    Public Sub Md5HashAndVerify()
        ' The digest comes back as uppercase hexadecimal, 32 characters for the 16-byte MD5 value.
        Assert.Equal("900150983CD24FB0D6963F7D28E17F72", DataHasher.GetMD5Hash("abc"))
        Assert.True(DataHasher.VerifyMD5Hashed("abc", "900150983CD24FB0D6963F7D28E17F72"))
        ' VerifyMD5Hashed compares case-sensitively, so the same digest in lowercase fails.
        Assert.False(DataHasher.VerifyMD5Hashed("abc", "900150983cd24fb0d6963f7d28e17f72"))
    End Sub
End Class
