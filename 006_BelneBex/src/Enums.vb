''' <summary>
''' Values of tblDiscs.intLocation: 1 folder or drive, 2 network path, 3 offline label, 4 DVD changer.
''' </summary>
Public Enum LocationTypes
    DriveLetter = 1
    NetworkPath = 2
    NetworkChanger = 4
End Enum

''' <summary>
''' The location type a disc gets when a title is imported without a place: kept on the shelf.
''' </summary>
Public Enum DiscType
    MainMovie = 3
End Enum

''' <summary>
''' Values of tblTitles.intTrailerType (-1 when the title has no local trailer).
''' </summary>
Public Enum LocalTrailerType
    AviFile = 1
    Folder = 2
End Enum
