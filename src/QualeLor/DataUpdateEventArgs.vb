' Event arguments that pair a fixed identifier with data, a stale flag and a consumption count,
' which are overwritten on each update.
Option Explicit On
Option Infer Off
Public Class DataUpdateEventArgs
   Inherits EventArgs

   Private _Identifier As String
   Private _Data As String
   Private _Stale As Boolean
   Private _Consumption As Integer

   ''' <summary>
   ''' Identifier is set only here and has no setter, so it stays fixed while Update replaces the
   ''' other three values.
   ''' </summary>
   Sub New(mIdentifier As String)
      _Identifier = mIdentifier
   End Sub

   ''' <summary>
   ''' Called by the field before each raise.
   ''' </summary>
   Friend Sub Update(mData As String, mStale As Boolean, mConsumption As Integer)
      ' Update is Friend, so only code in this assembly can change these values.
      _Data = mData
      _Stale = mStale
      _Consumption = mConsumption
   End Sub

   ReadOnly Property Identifier As String
      Get
         Return _Identifier
      End Get
   End Property

   ReadOnly Property Data As String
      Get
         Return _Data
      End Get
   End Property

   ReadOnly Property Stale As Boolean
      Get
         Return _Stale
      End Get
   End Property

   ReadOnly Property Consumption As Integer
      Get
         Return _Consumption
      End Get
   End Property

End Class
