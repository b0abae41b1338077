/*
 * Runs each generated proxy in its own application domain, whose application base is a new folder
 * under %TEMP%/ACLM. That folder is filled with copies of every file from the folders of this
 * assembly, the target class assembly and the interface assembly. GenerateProxy records the domain
 * and folder in the static registry under a new Guid, has a ProxyGenerator inside that domain
 * build the proxy, and stores the key on it through ISupportUnloading. UnloadDynamicAppDomain
 * later uses that key to drop the entry, unload the domain and delete its folder. Registering and
 * unloading both sweep ACLM subfolders at least 60 seconds old that no registered domain uses and
 * no held lock file marks busy.
 */
using System;
using System.IO;
using System.Security;
using System.Security.Policy;
using System.Reflection;

namespace IXVEVO.ActiveCheckLocalMode.SessionManager {

	#region ProxyManager
	internal class ProxyManager {
		static AppDomainRegistryEntryHashtable _appDomainRegistry = new AppDomainRegistryEntryHashtable();

		static string generatedProxyTemporaryDirectory = System.Environment.GetEnvironmentVariable("TEMP") + "/ACLM";

		internal static object GenerateProxy(string classAssemblyFilename, string targetClassName, string interfaceAssemblyFilename, string targetInterfaceName) {
			Evidence origEvidence = AppDomain.CurrentDomain.Evidence;
			// The new domain gets a copy of the current domain's evidence.
			Evidence newEvidence = new Evidence(origEvidence);

			string tempDirectory = CreateTempDirectory(targetClassName);

			// CodeBase is a file URI, and LocalPath gives the file system path whose folder is
			// copied.
			Uri localAssembly = new Uri(typeof (ProxyGenerator).Assembly.CodeBase);
			CopyRequiredAssembliesToDynamicApplicationBaseDirectory(tempDirectory, localAssembly.LocalPath, classAssemblyFilename, interfaceAssemblyFilename);

			AppDomainSetup setup = new AppDomainSetup();
			setup.ApplicationBase = tempDirectory;
			setup.DisallowBindingRedirects = true;

			AppDomain transientDomain = AppDomain.CreateDomain("ProxyDomain-" + Guid.NewGuid().ToString(), newEvidence, setup);
			transientDomain.AssemblyResolve += new ResolveEventHandler(OnAssemblyResolve);

			Guid appdomainKey = Guid.NewGuid();
			// The domain is registered before the proxy is built. Registration runs the cleanup
			// sweep, and a registered folder is never swept.
			RegisterDynamicAppDomain(appdomainKey, transientDomain, tempDirectory);

			string assemblyName = Assembly.GetExecutingAssembly().GetName().Name;
			string qualifiedClassName = typeof (ProxyGenerator).FullName;

			// Creates the generator inside the new domain, loading this assembly from that
			// domain's application base, and returns a remote reference to it.
			ProxyGenerator proxyGenerator = (ProxyGenerator) transientDomain.CreateInstanceAndUnwrap(assemblyName, qualifiedClassName);
			string localizedClassAssemblyFile = tempDirectory + "/" + Path.GetFileName(classAssemblyFilename);
			string localizedInterfaceAssemblyFile = tempDirectory + "/" + Path.GetFileName(interfaceAssemblyFilename);

			// The key lets UnloadDynamicAppDomain find this domain again. The cast throws if the
			// compiled class does not implement ISupportUnloading; a failed proxy's domain is
			// unregistered and unloaded, and its folder left to the cleanup pass.
			object proxyObject;
			try {
				proxyObject = proxyGenerator.GenerateRemotedProxyObject(tempDirectory, localizedClassAssemblyFile, targetClassName, localizedInterfaceAssemblyFile, targetInterfaceName);
				((ISupportUnloading)proxyObject).AppDomainKey = appdomainKey;
			} catch {
				// Remove also calls OnRemoveRegistryEntry on the entry.
				_appDomainRegistry.Remove(appdomainKey);
				AppDomain.Unload(transientDomain);
				throw;
			}

			return proxyObject;
		}

		static void CopyRequiredAssembliesToDynamicApplicationBaseDirectory(string tempDir, string hostControllerAssemblyFilename, string targetClassAssemblyFilename, string targetInterfaceAssemblyFilename) {
			// Only top-level files are copied, and they overwrite. A same-named file from a later
			// folder replaces the earlier copy, so the interface folder wins over the class
			// folder, which wins over the host's.
			CopyAllFiles(Path.GetDirectoryName(hostControllerAssemblyFilename), tempDir);
			CopyAllFiles(Path.GetDirectoryName(targetClassAssemblyFilename), tempDir);
			CopyAllFiles(Path.GetDirectoryName(targetInterfaceAssemblyFilename), tempDir);
		}

		static void CopyAllFiles(string sourceDir, string targetDir) {
			foreach (string file in Directory.GetFiles(sourceDir)){
				File.Copy(file, targetDir + "\\" + Path.GetFileName(file), true);
			}
		}
		static string CreateTempDirectory(string className) {
			Guid g = Guid.NewGuid();
			// For example, class Foo gives %TEMP%/ACLM/Foo_<new guid>; CreateDirectory also
			// creates the ACLM root if it is missing.
			string tempDir = generatedProxyTemporaryDirectory + "/" + className + "_" + g.ToString();

			if (!Directory.Exists(tempDir))
				Directory.CreateDirectory(tempDir);

			return tempDir;
		}

		internal static void RegisterDynamicAppDomain(Guid appDomainKey, AppDomain appDomain, string dynamicApplicationBaseDirectory) {
			AppDomainRegistryEntry value = new AppDomainRegistryEntry(appDomain, dynamicApplicationBaseDirectory);
			_appDomainRegistry.Add(appDomainKey, value);

			CleanupAllTempDirectories();
		}

		/// <summary>
		/// Does nothing for an object that doesn't implement ISupportUnloading or whose key is not
		/// registered. Any exception is logged rather than thrown.
		/// </summary>
		internal static void UnloadDynamicAppDomain(object unloadableObject) {
			try {
				if (unloadableObject is ISupportUnloading) {
					ISupportUnloading unloadable = (ISupportUnloading)unloadableObject;
					if (_appDomainRegistry.Contains(unloadable.AppDomainKey)) {
						AppDomainRegistryEntry value = _appDomainRegistry[unloadable.AppDomainKey];
						_appDomainRegistry.Remove(unloadable.AppDomainKey);

						// Note: must wait until AppDomain is cleared from memory before we can delete the
						// directory.  Otherwise, the files are in use and can't be deleted.
						AppDomain.Unload(value.AppDomain);
						DeleteFileSystemInfo(new DirectoryInfo(value.DynamicApplicationBaseDirectory));

						CleanupAllTempDirectories();
					}
				}
			} catch (CannotUnloadAppDomainException ie) {
				ServiceFacade.LogUtil.LogMsg("[  Aborted] UnloadDynamicAppDomain - CannotUnloadAppDomainException: " + ie.ToString());
			} catch (Exception ex) {
				ServiceFacade.LogUtil.LogMsg("[  Aborted] UnloadDynamicAppDomain - CannotUnloadAppDomainException: " + ex.ToString());
			}
		}

		static void CleanupAllTempDirectories() {
			string appDataPath = generatedProxyTemporaryDirectory;
			string[] subDirectories = Directory.GetDirectories(appDataPath);

			foreach(string subDirectory in subDirectories) {
				if (!IsSubDirectoryInUse(subDirectory)) {
					// An unused folder created 45 seconds ago is kept for a later sweep. At 60
					// seconds or more it is deleted, and a failed delete is ignored so the next
					// sweep retries it.
					TimeSpan diff = DateTime.Now.Subtract(Directory.GetCreationTime(subDirectory));
					if (diff.TotalSeconds >= 60) {
						try {
							DeleteFileSystemInfo(new DirectoryInfo(subDirectory));
						} catch (Exception) {
						}
					}
				}
			}
		}

		static bool IsSubDirectoryInUse(string subDirectory) {
			bool inUse = false;
			foreach (AppDomainRegistryEntry value in _appDomainRegistry.Values) {
				// Folder paths mix / and \ separators, so both sides go through GetFullPath before
				// they are compared.
				if (Path.GetFullPath(subDirectory) == Path.GetFullPath(value.DynamicApplicationBaseDirectory)) {
					inUse = true;
					break;
				}
			}

			// Check the lock file to see if another process had the assembly locked
			if (!inUse) {
				string lockFilename = subDirectory + "\\lock.sem";
				if (File.Exists(lockFilename)) {
					try {
						// Opening for write fails with IOException while another process holds
						// lock.sem open without sharing. A missing lock file counts as free.
						FileStream lockFile = File.OpenWrite(lockFilename);
						lockFile.Close();
					} catch (IOException) {
						inUse = true;
					}
				}
			}

			return inUse;
		}

		/// <summary>
		/// Tries &lt;short name&gt;.dll, then &lt;short name&gt;.exe, relative to the current
		/// directory. Failing that, it returns this assembly only on an exact full-name match; null
		/// leaves the load failed. For example, "Foo, Culture=neutral" checks Foo.dll.
		/// </summary>
		static Assembly OnAssemblyResolve(object sender, ResolveEventArgs args) {
			Assembly theAssemblyRequested = null;
			string shortAssemblyName = new AssemblyName(args.Name).Name;
			string dllAssemblyName = shortAssemblyName + ".dll";
			string exeAssemblyName = shortAssemblyName + ".exe";

			if (File.Exists(dllAssemblyName))
				theAssemblyRequested = Assembly.LoadFrom(dllAssemblyName);
			else
			if (File.Exists(exeAssemblyName))
				theAssemblyRequested = Assembly.LoadFrom(exeAssemblyName);
			else
				theAssemblyRequested = (Assembly.GetExecutingAssembly().FullName == args.Name) ? Assembly.GetExecutingAssembly() : null;
			return theAssemblyRequested;
		}

		static void DeleteFileSystemInfo(FileSystemInfo fsi) {
			// Clearing attributes such as read-only lets Delete succeed. Children are deleted
			// first because a non-recursive directory Delete needs an empty directory.
			fsi.Attributes = FileAttributes.Normal;

			DirectoryInfo di = fsi as DirectoryInfo;
			if (di != null) {
				foreach (FileSystemInfo dirInfo in di.GetFileSystemInfos())
					DeleteFileSystemInfo(dirInfo);
			}

			fsi.Delete();
		}


	}
	#endregion

}
