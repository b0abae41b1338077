/*
 * Base for remotable proxies that build their wrapped object through the abstract loader at
 * construction and carry a Guid key set by callers.
 */
using System;
using System.Runtime.Remoting.Lifetime;
using IXVEVO.ActiveCheckLocalMode.ServiceFacade;

namespace IXVEVO.ActiveCheckLocalMode.SessionManager
{
	public abstract class RemotedProxyBase : MarshalByRefObject, ISupportUnloading
	{
		protected object proxiedObject;
		private Guid _appDomainKey;

		protected abstract object LoadProxiedObjectFromTargetAssembly();

		public RemotedProxyBase()
		{
			// This runs the derived override before any derived constructor body.
			proxiedObject = LoadProxiedObjectFromTargetAssembly();
		}

		public Guid AppDomainKey
		{
			get
			{
				return _appDomainKey;
			}
			set
			{
				_appDomainKey = value;
			}
		}
	}
}
