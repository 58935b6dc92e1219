Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports BusinessProperty = OblaTec.BW2Browser.BusinessObjects.BusinessProperty
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser

Namespace Dimensions
End Namespace
