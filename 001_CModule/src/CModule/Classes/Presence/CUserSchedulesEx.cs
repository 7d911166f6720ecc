using CModule.Classes.Anagraph;
using CModule.Interfaces;
using Devart.Data.MySql;
using Microsoft.VisualBasic.CompilerServices;
using Newtonsoft.Json;
using System;
using ToolKit;

namespace CModule.Classes.Presence
{
    public class CUserSchedulesEx
    {
        public CUserSchedulesEx(MySqlConnection cn, int IdDeptUse, DateTime Date1, DateTime Date2, bool IsUser = true)
        {
        }
        public CUserSchedulesEx(int IdDeptUse, DateTime Date1, DateTime Date2, bool IsUser = true)
        {

        }
    }
}
