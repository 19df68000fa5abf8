Imports System.Diagnostics.CodeAnalysis

' This file is used by Code Analysis to maintain SuppressMessage 
' attributes that are applied to this project or a given assembly scope.
' Only source code or assembly attributes can be merged into a given
' GlobalSuppressions.cs file.
' 
' To add a suppression to this file, select "All Files" on the Project menu,
' then right-click the project file above and click "Add" -> "Existing Item...".
' Browse to and select the GlobalSuppressions.cs file, choose the default
' "Add as Link" option, and click Add button. After this the project file may need
' to be reloaded before the node appears (double-click the project to edit the .xproj
' file directly). You may then right-click the existing item and select "Include
' in Project".
' After the file is included in the project it can be used to declare global 
' suppressions by selecting the scope of the project, then right-clicking and
' selecting "Add Suppression...".
' 
' You should manually inspect any suppressions added to this file and update the
' justification accordingly. This will be automated in a future version of Code
' Analysis.
'

<Assembly: SuppressMessage("Code Quality", "IDE0079:Remove unnecessary suppression", Justification:="<Ausstehend>", Scope:="member", Target:="~M:PelnoVia.LimitedSizeStack`1.ReturnCopyedList~System.Collections.Generic.List{`0}")>
<Assembly: SuppressMessage("Code Quality", "IDE1006:Naming Styles", Justification:="<Ausstehend>", Scope:="type", Target:="~T:PelnoVia.strctDBWResult")>
