/*
 * Lets a proxy carry the Guid key of its hosting application domain.
 */
using System;

namespace IXVEVO.ActiveCheckLocalMode.SessionManager {
	#region ISupportUnloading
	public interface ISupportUnloading {
		Guid AppDomainKey {
			get;
			set;
		}
	}
	#endregion
}
