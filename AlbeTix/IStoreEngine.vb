' Declares a lifecycle pair, Initialize and Terminate, with no other members.
Option Strict On
Option Explicit On

Public Interface IStoreEngine

    Sub Initialize()
    Sub Terminate()
End Interface
