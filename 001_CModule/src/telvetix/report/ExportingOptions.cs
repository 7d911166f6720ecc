/*
 * Holds page layout settings for a report export: page size, colour mode, orientation, page
 * dimensions, margins and a proportion lock. Both constructors start from LoadDefaults; the
 * two-argument constructor then lets LoadFromIni override values from one INI section, and
 * SaveToIni writes the same key names back, so a save followed by a load reads the same keys.
 */
using ToolKit;

namespace telvetix.report
{
    public class ExportingOptions
    {
        #region Constructor and LoadMethodes

        public ExportingOptions()
        {
            LoadDefaults();
        }

        /// <summary>
        /// Chains to the parameterless constructor, so the defaults are in place before the INI is
        /// read.
        /// </summary>
        public ExportingOptions(string iniPath, string section) : this()
        {
            LoadFromIni(iniPath, section);
        }

        /// <summary>
        /// Does nothing when the file is missing, leaving the current values. Each Read call
        /// receives the field's current value, which right after construction is the default from
        /// LoadDefaults.
        /// </summary>
        public void LoadFromIni(string iniPath, string section)
        {
            if (System.IO.File.Exists(iniPath))
            {
                // The cast from int to enum does not validate, so a stored 9 becomes an
                // EOrientaion value that has no name.
                this.orientation = (EOrientaion)CModule.IniCommands.Read(section, "Orientation", (int)this.orientation, iniPath).ToInt();
                this.isColored = (EColored)CModule.IniCommands.Read(section, "Color", (int)this.isColored, iniPath).ToInt();
                this.pageSize = (EPageSize)CModule.IniCommands.Read(section, "PageSize", (int)this.pageSize, iniPath).ToInt();

                this.pageHeight = (double)CModule.IniCommands.Read(section, "PageHeight", this.pageHeight, iniPath).ToDecimal();
                this.pageWidth = (double)CModule.IniCommands.Read(section, "PageWidth", this.pageWidth, iniPath).ToDecimal();

                this.marginTop = (double)CModule.IniCommands.Read(section, "MarginTop", this.marginTop, iniPath).ToDecimal();
                this.marginLeft = (double)CModule.IniCommands.Read(section, "MarginLeft", this.marginLeft, iniPath).ToDecimal();
                this.marginRight = (double)CModule.IniCommands.Read(section, "MarginRight", this.marginRight, iniPath).ToDecimal();
                this.marginBottom = (double)CModule.IniCommands.Read(section, "MarginBottom", this.marginBottom, iniPath).ToDecimal();

                this.lockedProportion = CModule.IniCommands.Read(section, "LockedProportion", this.lockedProportion, iniPath).ToBool();
            }
        }

        /// <summary>
        /// A height of 11.7 and a width of 8.3 are the A4 sheet in inches, which matches pageSize
        /// A4.
        /// </summary>
        public void LoadDefaults()
        {
            this.orientation = EOrientaion.Horizontal;
            this.isColored = EColored.colored;
            this.pageSize = EPageSize.A4;
            this.pageHeight = 11.7;
            this.pageWidth = 8.3;

            this.marginTop = 0.2;
            this.marginLeft = 0.2;
            this.marginRight = 0.2;
            this.marginBottom = 0.2;

            this.lockedProportion = true;
        }

        public void SaveToIni(string iniPath, string section)
        {
            // ToInt turns the enum into its number.
            // Horizontal is stored as 0.
            CModule.IniCommands.Write(section, "Orientation", this.orientation.ToInt().ToString(), iniPath);
            CModule.IniCommands.Write(section, "Color", this.isColored.ToInt().ToString(), iniPath);
            CModule.IniCommands.Write(section, "PageSize", this.pageSize.ToInt().ToString(), iniPath);

            // double.ToString uses the current culture, which AppMultilanguage.init sets for the
            // thread; under it-IT the value 0.2 is written as 0,2.
            CModule.IniCommands.Write(section, "PageHeight", this.pageHeight.ToString(), iniPath);
            CModule.IniCommands.Write(section, "PageWidth", this.pageWidth.ToString(), iniPath);

            CModule.IniCommands.Write(section, "MarginTop", this.marginTop.ToString(), iniPath);
            CModule.IniCommands.Write(section, "MarginLeft", this.marginLeft.ToString(), iniPath);
            CModule.IniCommands.Write(section, "MarginRight", this.marginRight.ToString(), iniPath);
            CModule.IniCommands.Write(section, "MarginBottom", this.marginBottom.ToString(), iniPath);

            // bool.ToString writes True or False.
            CModule.IniCommands.Write(section, "LockedProportion", this.lockedProportion.ToString(), iniPath);
        }
        #endregion

        #region Enumerated
        public enum EOrientaion
        {
            Horizontal, Vertical
        }
        public enum EColored
        {
            colored, blackWhite
        }
        public enum EPageSize
        {
            /// <summary>
            /// Numbering starts at 1, so a 0 read from an INI file is not a named page size.
            /// </summary>
            A1 = 1,
            A2,
            A3,
            A4,
            Custom
        }
        #endregion

        #region Properties

        public EPageSize pageSize { get; set; }
        public EColored isColored { get; set; }

        public EOrientaion orientation { get; set; }

        public double marginTop { get; set; }
        public double marginRight { get; set; }
        public double marginLeft { get; set; }
        public double marginBottom { get; set; }

        public double pageHeight { get; set; }
        public double pageWidth { get; set; }

        /// <summary>
        /// Only stored, loaded and saved here; nothing in this class applies it when the width or
        /// height changes.
        /// </summary>
        public bool lockedProportion { get; set; }

        #endregion
    }
}
