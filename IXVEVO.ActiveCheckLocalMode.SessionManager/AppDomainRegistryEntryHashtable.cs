/*
 * Keeps AppDomainRegistryEntry values under Guid keys in a Hashtable. It calls
 * OnRemoveRegistryEntry on an entry when Remove takes it out or when the indexer replaces it with
 * a different instance. Add never notifies.
 */
using System;
using System.Collections;

namespace IXVEVO.ActiveCheckLocalMode.SessionManager {
	#region AppDomainRegistryEntryHashtable
	internal class AppDomainRegistryEntryHashtable {
		Hashtable htAppDomainRegistry = new Hashtable();

		public void Add(Guid key, AppDomainRegistryEntry value) {
			// Hashtable.Add throws ArgumentException for a key already present.
			htAppDomainRegistry.Add(key, value);
		}

		internal AppDomainRegistryEntry this [Guid key] {
			get {
				// Yields null for a key that is not present.
				return (AppDomainRegistryEntry)htAppDomainRegistry[key];
			}
			set {
				// Assigning the same instance again skips the notification.
				if (htAppDomainRegistry.ContainsKey(key) && ((AppDomainRegistryEntry)htAppDomainRegistry[key] != value))
					this[key].OnRemoveRegistryEntry();
				htAppDomainRegistry[key] = value;
			}
		}

		internal bool Contains(Guid key) {
			return htAppDomainRegistry.Contains(key);
		}

		internal void Remove(Guid key) {
			if (htAppDomainRegistry.Contains(key)) {
				this[key].OnRemoveRegistryEntry();
				htAppDomainRegistry.Remove(key);
			}
		}

		internal AppDomainRegistryEntry[] Values {
			get {
				ArrayList arrayValues = new ArrayList();
				foreach (AppDomainRegistryEntry value in htAppDomainRegistry.Values) {
					arrayValues.Add(value);
				}
				return (AppDomainRegistryEntry [])arrayValues.ToArray(typeof(AppDomainRegistryEntry));
			}
		}
	}
	#endregion
}
