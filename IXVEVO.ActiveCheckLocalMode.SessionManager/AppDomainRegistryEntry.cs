/*
 * Pairs an AppDomain with its base directory and keeps a lock.sem file in that directory open for
 * writing from construction until OnRemoveRegistryEntry, which closes the stream and then tries to
 * delete the file.
 */
using System;
using System.IO;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Lifetime;
using System.Runtime.Remoting.Services;

namespace IXVEVO.ActiveCheckLocalMode.SessionManager
{
	internal class AppDomainRegistryEntry
	{
		internal AppDomain AppDomain
		{
			get
			{
				return _appDomain;
			}
		}

		internal string DynamicApplicationBaseDirectory
		{
			get
			{
				return _dynamicApplicationBaseDirectory;
			}
		}
		private FileStream _semaphoreStream;
		private AppDomain _appDomain;
		private string _dynamicApplicationBaseDirectory;
		internal AppDomainRegistryEntry(AppDomain appDomain,
			string dynamicApplicationBaseDirectory)
		{
			_appDomain = appDomain;
			_dynamicApplicationBaseDirectory = dynamicApplicationBaseDirectory;
			_semaphoreStream = new FileStream(dynamicApplicationBaseDirectory + "\\lock.sem",
				FileMode.Create, FileAccess.Write);
		}

		internal void OnRemoveRegistryEntry()
		{
			// The stream is closed first because its open handle, with default sharing, would make
			// the delete fail.
			_semaphoreStream.Close();
			try
			{
				// Any failure is swallowed, leaving the file in place.
				File.Delete(_dynamicApplicationBaseDirectory + "\\lock.sem");
			}
			catch (Exception e)
			{
				// ignore
			}
		}
	}
}
