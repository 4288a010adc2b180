''' <summary>
''' Each zipped member follows its plain one. The pool loads master copies with
''' enVBWBFileFormatCustom.
''' </summary>
Public Enum enVBWorkbookFileFormat As Int32
    enVBWBFileFormatXML = 1
    enVBWBFileFormatBinary = 2
    enVBWBFileFormatXMLZipped = 3
    enVBWBFileFormatBinaryZipped = 4
    enVBWBFileFormatASBinary = 5
    enVBWBFileFormatASBinaryZipped = 6
    enVBWBFileFormatFSBinary = 7    'fast serializer binary
    enVBWBFileFormatFSBinaryZipped = 8    'fast serializer binary
    enVBWBFileFormatCustom = 9    'custom saver of module.h
    enVBWBFileFormatCustomZipped = 10
End Enum
