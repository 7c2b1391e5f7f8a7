Imports System.IO.IsolatedStorage
Imports System.Network.Communication
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Ixteria.Foundation
Imports Ixteria.Common.Component
Imports Ixteria.Common.Helper
Imports Ixteria.Common.Debuger
Imports Ixteria.Common.Expression
Imports Ixteria.Common.Action
Imports Ixteria.Graphics
Imports Ixteria.Graphics.Effects
Imports Ixteria.Resources
Imports Ixteria.Resources.ContentManagers
Imports Ixteria.Resources.ResourceManager
Imports Ixteria.Scripting
Imports Ixteria.Scripting.ScriptingHost
Imports Ixteria.UI.Compoents
Imports Ixteria.UI.Controls
Imports Ixteria.UI.Collections.EmeditedObservableCollection
Imports Ixteria.UI.Effects
Imports Ixteria.UI.Extension
Imports Ixteria.UI.Input
Imports Ixteria.Foundation.IO
Imports Ixteria.Foundation.CompoentModel
Imports Ixteria.Foundation.Messaging
Imports Ixteria.Foundation.Runtime
Imports Ixteria.Foundation.Runtime.Serialization
Imports Ixteria.Foundation.Diagnostics
Imports Ixteria.Foundation.Threading
Imports Ixteria.Core
Imports Ixteria.Core.Services

Imports Ixteria.UI.Threading

Partial Public Class GameRender
''' <summary>
''' Gets the SpriteBatch object that is used to render the Screen to be prepared to start.
''' </summary>
Public WithEvents SystemSpriteBatch As SpriteBatch


End Class
