/*
 * Carries a device message to event handlers as a content kind plus a list of payload values.
 * Plain values default to the data kind, a lone string becomes the text kind holding that string,
 * and a kind can also be given explicitly.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace CModule.Devices
{    
    public class DeviceMessageEventArgs : EventArgs
    {
        public DeviceMessageContent msgContent;
        public List<object> data;
        public DeviceMessageEventArgs(params object[] pdata)
        {
            msgContent = DeviceMessageContent.data;
            this.data = pdata.ToList<object>();
        }
        public DeviceMessageEventArgs(DeviceMessageContent _msgContent, params object[] pdata)
        {
            msgContent = _msgContent;
            this.data = pdata.ToList<object>();
        }
        public DeviceMessageEventArgs(string message)
        {
            msgContent = DeviceMessageContent.text;
            this.data = new List<object>() { message };
        }
    }
}
