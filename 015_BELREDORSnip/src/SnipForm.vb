' Declares a delegate for handlers taking a sender and WindowMenuEventArgs.
Option Strict On
Imports System
Imports System.CodeDom.Compiler
Imports System.Resources
Public Delegate Sub WindowMenuEventHandler(ByVal sender As Object, ByVal ev As WindowMenuEventArgs)
