''' <summary>
''' Declares members that append domain names, byte arrays, byte strings, single bytes and UInt16
''' values, each returning a Boolean.
''' </summary>
Friend Interface IDNSDataPacker
    Function AppendDomain(ByVal dom As DomName, ByVal zip As Boolean) As Boolean
    Function AppendBytes(ByVal ba As Byte()) As Boolean
    Function AppendByteString(ByVal bs As ByteString) As Boolean
    Function AppendByte(ByVal v As Byte) As Boolean
    Function AppendUInt16(ByVal value As UInt16) As Boolean
End Interface
