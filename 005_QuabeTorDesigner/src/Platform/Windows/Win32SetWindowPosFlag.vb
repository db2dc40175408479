' Bit flags for placing a window, combined with Or into one UInteger; DrawFrame and FrameChanged
' share &H20, and DoNotChangeOwnerZOrder and DoNotReposition share &H200, so each pair acts as
' aliases.
Namespace Platform.Windows
<Flags()>
Friend Enum Win32SetWindowPosFlag As UInteger
    SynchronousWindowPosition = &H4000
    DeferErase = &H2000
    DrawFrame = &H20
    FrameChanged = &H20
    HideWindow = &H80
    DoNotActivate = &H10
    DoNotCopyBits = &H100
    IgnoreMove = &H2
    DoNotChangeOwnerZOrder = &H200
    DoNotRedraw = &H8
    DoNotReposition = &H200
    DoNotSendChangingEvent = &H400
    IgnoreResize = &H1
    IgnoreZOrder = &H4
    ShowWindow = &H40
End Enum
End Namespace
