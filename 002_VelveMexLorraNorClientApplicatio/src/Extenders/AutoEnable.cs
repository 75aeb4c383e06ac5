using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

namespace VelveMex.LorraNor.ClientApplication.Extenders
{
	public enum EnableType
	{
		/// <summary>The extender leaves the component alone.</summary>
		AlwaysDisabled,
		OnlyWhenConnected,
		OnlyWhenNotConnected,
		/// <summary>Connected and not sitting at a table.</summary>
		OnlyWhenUserNotInTable
	}

	/// <summary>
	/// Enables each component only in the connection state its EnableType names; the window
	/// tells it the state through Connected and UserInTable.
	/// </summary>
	[ProvideProperty("AutoEnable", typeof(IComponent))]
	public class AutoEnable : Component, IExtenderProvider
	{
		private Dictionary<IComponent, EnableType> types = new Dictionary<IComponent, EnableType>();
		private bool connected;
		private bool userInTable;

		public bool Connected
		{
			get { return this.connected; }
			set { this.connected = value; this.Update(); }
		}

		public bool UserInTable
		{
			get { return this.userInTable; }
			set { this.userInTable = value; this.Update(); }
		}

		public bool CanExtend(object extendee)
		{
			return extendee is IComponent;
		}

		public EnableType GetAutoEnable(IComponent component)
		{
			EnableType type;
			return this.types.TryGetValue(component, out type) ? type : EnableType.AlwaysDisabled;
		}

		public void SetAutoEnable(IComponent component, EnableType type)
		{
			this.types[component] = type;
		}

		/// <summary>
		/// Sets Enabled on every managed ToolStripItem and Control from the current state.
		/// </summary>
		public void Update()
		{
			foreach (KeyValuePair<IComponent, EnableType> pair in this.types)
			{
				bool enabled;
				switch (pair.Value)
				{
					case EnableType.OnlyWhenConnected: enabled = this.connected; break;
					case EnableType.OnlyWhenNotConnected: enabled = !this.connected; break;
					case EnableType.OnlyWhenUserNotInTable: enabled = this.connected && !this.userInTable; break;
					default: continue;
				}
				if (pair.Key is ToolStripItem)
				{
					((ToolStripItem)pair.Key).Enabled = enabled;
				}
				else if (pair.Key is Control)
				{
					((Control)pair.Key).Enabled = enabled;
				}
			}
		}
	}
}
