''' <summary>
''' Each member has an explicit number, so a stored value maps back to the same plug-in kind only
''' while these numbers stay unchanged. Skip and Ignore carry no answer.
''' </summary>
Friend Enum PlugInType As Integer
    ' The plug-in is a base class plug-in that can make
    ' any kind of answer.
    Base = 0

    ' The plug-in is only capable of returning a host address
    GetHost = 1

    ' The plug-in is only capable of returning
    ' GetHost() and GetNameServer()
    GetAnswer = 2

    ' The plug-in is not capable of returning anything.
    ' Instead, it is a normal plugin that wants to
    ' skip this rule, if possible.
    Skip = 3

    ' The plug-in is not capable of returning anything.
    ' Instead, it is a plugin that wants to ignore the
    ' query iself. Other code will determine what to do
    ' with the query.
    Ignore = 4

    ' This parameter is used to clone the first answer
    ' record from another answer and use it as the main
    ' replacement answer.
    CloneAnswer = 5

End Enum
