' Stand-in for the namespaces of the outside Z-Wave libraries that 017_Scheduler's files import
' but take nothing from. A namespace exists only through a type, so each holds one internal
' placeholder, which no caller can see (Zensys.ZWave.Devices holds the one type an alias names).

Namespace Zensys.Util
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.COM
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.ColorSwitch
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.Command
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.CommandClasses.Command
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.CommandClasses.CommandFactory
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.Devices
    ' Named only by an Imports alias (ZWave_Devices.SyncSecurity: ZWaveNode = Zensys.ZWave.Devices.ZWaveNode);
    ' nothing uses it.
    Public Class ZWaveNode
    End Class
End Namespace

Namespace Zensys.ZWave.Devices.Alarm
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.Devices.Basic
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.Devices.BinarySwitch
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.Devices.ColorSwitch
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.Devices.Common
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.Devices.Lock
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.Devices.Meter
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.Devices.SensorMultilevel
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.Enums
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.Exceptions
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.Layers
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.Parsers
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.Portal
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.Xml
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace Zensys.ZWave.Z
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace ZWaveLib
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace ZWaveLib.ZWCapability
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace ZWaveLib.ZWElement
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace ZWaveLib.ZWFrame
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace ZWaveLib.ZWaveAGI
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace ZWaveLib.modSerial
    Friend Class NamespacePlaceholder
    End Class
End Namespace

Namespace ZWaveLib.modZWave
    Friend Class NamespacePlaceholder
    End Class
End Namespace
