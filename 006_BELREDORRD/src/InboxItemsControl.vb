' Declares the handler signature for window menu events, taking a sender and WindowMenuEventArgs.
Imports BearWare

Public Delegate Sub WindowMenuEventHandler(sender As Object, ev As WindowMenuEventArgs)
