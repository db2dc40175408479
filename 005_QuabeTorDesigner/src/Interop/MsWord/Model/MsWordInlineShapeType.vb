' Lists the kinds of inline shape in a Word document as Byte values, starting at 1 and jumping
' from 16 to 19, so the values are not one contiguous range.
Namespace Interop.MsWord.Model
Friend Enum MsWordInlineShapeType As Byte
    EmbeddedOLEObject = 1
    LinkedOLEObject = 2
    Picture = 3
    LinkedPicture = 4
    OLEControlObject = 5
    HorizontalLine = 6
    PictureHorizontalLine = 7
    LinkedPictureHorizontalLine = 8
    PictureBullet = 9
    ScriptAnchor = 10
    OWSAnchor = 11
    Chart = 12
    Diagram = 13
    LockedCanvas = 14
    SmartArt = 15
    WebVideo = 16
    ThreeDModel = 19
    LinkedThreeDModel = 20
End Enum
End Namespace
