''' <summary>
''' Checks that a two-entry manifest JSON deserializes into UpdateData with each field and nested
''' list item intact.
''' </summary>
Public Class JSONSerializerTests

    <Fact>
    Public Sub DeSerializeReadsTheManifest()
        ' The JSON keys are spelled exactly like the public fields, because the serializer maps
        ' members by name.
        Dim data As UpdateData = JSONSerializer(Of UpdateData).DeSerialize(
            "{""v_name"":""Spiel"",""v_version"":""1.4"",""v_executable"":""Spiel.exe"",""v_files"":[" &
            "{""v_filename"":""Spiel.exe"",""v_hash"":""0cc175b9c0f1b6a831c399e269772661"",""v_size"":1024}," &
            "{""v_filename"":""Karten/welt.pak"",""v_hash"":""92eb5ffee6ae2fec3ad71c777531578f"",""v_size"":3000000000}]}")

        Assert.Equal("Spiel", data.v_name)
        Assert.Equal("1.4", data.v_version)
        Assert.Equal("Spiel.exe", data.v_executable)
        Assert.Equal(2, data.v_files.Count)
        ' Entries keep the order of the JSON array.
        Assert.Equal("Spiel.exe", data.v_files(0).v_filename)
        Assert.Equal("0cc175b9c0f1b6a831c399e269772661", data.v_files(0).v_hash)
        Assert.Equal(1024L, data.v_files(0).v_size)
        Assert.Equal("Karten/welt.pak", data.v_files(1).v_filename)
        Assert.Equal("92eb5ffee6ae2fec3ad71c777531578f", data.v_files(1).v_hash)
        ' The size 3000000000 is above Int32's maximum of 2147483647, so it only arrives unchanged
        ' because v_size is Int64.
        Assert.Equal(3000000000L, data.v_files(1).v_size)
    End Sub

End Class
