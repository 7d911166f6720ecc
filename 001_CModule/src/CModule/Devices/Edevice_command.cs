/*
 * Commands for users on a device: send, read and delete, numbered from zero.
 */
using System.Collections.Concurrent;
using System.Windows.Forms;
using CModule.Classes;
using CModule.Classes.Moduli;
using Microsoft.VisualBasic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ToolKit;

namespace CModule.Devices
{
    public enum Edevice_command
    {
        SetUsers = 0,
        GetUsers = 1,
        DelUsers = 2
    }
}
