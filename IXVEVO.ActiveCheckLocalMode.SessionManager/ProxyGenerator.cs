/*
 * Builds a C# proxy class for a target class and an interface it implements, compiles it in memory
 * and returns an instance. GenerateRemotedProxyObject loads both types from their assembly files
 * and gets a CodeDOM graph from CreateProxyForInterface, which is also written as source to the
 * TEMP folder. It then compiles that graph against the class, host and interface assemblies in the
 * temp directory plus their references. The generated class derives from RemotedProxyBase and the
 * interface, and its constructor casts the base's proxiedObject into _obj. Every generated
 * property, method and event forwards to _obj.
 */
using System;
using System.IO;
using System.Text;
using System.Reflection;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.Collections;
using System.Linq;

namespace IXVEVO.ActiveCheckLocalMode.SessionManager {
	#region ProxyGenerator
	/// <summary>
	/// As a MarshalByRefObject it can be created by CreateInstanceAndUnwrap in another application
	/// domain, and calls then run there, so the assemblies it loads and compiles belong to that
	/// domain.
	/// </summary>
	internal class ProxyGenerator:MarshalByRefObject {

		/// <summary>
		/// Throws InitializationException when either type name is not found in its assembly or the
		/// compiler reports errors. The class and interface files are referenced by file name under
		/// tempDir, so copies with those names must exist there. The result is an instance of the
		/// class named Proxy.&lt;class name&gt;Proxy.
		/// </summary>
		internal object GenerateRemotedProxyObject(string tempDir, string classAssemblyFilename, string targetClassName, string interfaceAssemblyFilename, string targetInterfaceName){
			Type targetClass = Assembly.LoadFrom(classAssemblyFilename).GetType(targetClassName);
			if (targetClass == null)
				throw new ServiceFacade.InitializationException("The target class: " + targetClassName +" couldn't be loaded from: "+ classAssemblyFilename + "...");

			Type targetInterface = Assembly.LoadFrom(interfaceAssemblyFilename).GetType(targetInterfaceName);
			if (targetInterface == null)
				throw new ServiceFacade.InitializationException("The target class: " + targetInterfaceName +" couldn't be loaded from: "+ interfaceAssemblyFilename + "...");

			// Generate proxy source code from intermediate memory representation of code
			CodeCompileUnit cu = GenerateProxyFromUnloadableAssembly(targetClass, targetInterface);

			CodeDomProvider provider = CodeDomProvider.CreateProvider("CSharp");

			// Compile the proxy into an in-memory assembly
			string buildClass = tempDir + "\\" + Path.GetFileName(classAssemblyFilename);
			// CodeBase is a URI, but Path.GetFileName still yields its last segment, the host
			// assembly's file name, which is joined here to tempDir.
			string buildHost = tempDir + "\\" + Path.GetFileName(Assembly.GetExecutingAssembly().CodeBase);
			string buildInterface = tempDir + "\\" + Path.GetFileName(interfaceAssemblyFilename);
			CompilerParameters compilerParameter = new CompilerParameters(new string [] { buildClass, buildHost, buildInterface });
			// The assemblies each of the three references are added too, so types from them in the
			// proxy's signatures resolve. Each call skips names already in the list, including
			// those added by the calls before it.
			compilerParameter.ReferencedAssemblies.AddRange(GetNonIncludedReferencedAssemblyFilenames(compilerParameter, targetClass, tempDir));
			compilerParameter.ReferencedAssemblies.AddRange(GetNonIncludedReferencedAssemblyFilenames(compilerParameter, targetInterface, tempDir));
			compilerParameter.ReferencedAssemblies.AddRange(GetNonIncludedReferencedAssemblyFilenames(compilerParameter, GetType(), tempDir));
			// GenerateInMemory loads the result into the domain running this code, which is the
			// transient domain when called through ProxyManager.
			compilerParameter.GenerateInMemory = true;
			compilerParameter.IncludeDebugInformation = true;

			CompilerResults results = provider.CompileAssemblyFromDom(compilerParameter, cu);

			StringBuilder compileResults = new StringBuilder();
			// Errors holds warnings as well as errors, so the text lists both, but only real
			// errors stop the build below.
			compileResults.AppendFormat("\nDynamic Compiliation Errors\n------------------------------------------------\n");
			for (int i = 0; i < results.Errors.Count; i++) {
				compileResults.AppendFormat("  {0}\n", results.Errors[i].ErrorText);
			}

			if (results.Errors.HasErrors) {
				throw new ServiceFacade.InitializationException(compileResults.ToString());
			}

			// The name follows CreateProxyForInterface: a target class Foo yields Proxy.FooProxy.
			object createdClass = results.CompiledAssembly.CreateInstance("Proxy." + targetClass.Name + "Proxy");

			return createdClass;
		}

		/// <summary>
		/// For each assembly the target type's assembly references, Assembly.Load resolves it to
		/// learn its file name. A copy with that name in assemblyDirectory is preferred; otherwise
		/// the bare file name is kept. A name already in the compiler's list, compared as an exact
		/// string, is skipped. Assembly.Load throws when a reference cannot be resolved.
		/// </summary>
		string[] GetNonIncludedReferencedAssemblyFilenames(CompilerParameters compilerParameters, Type targetType, string assemblyDirectory) {
			ArrayList referencedAssemblyFilenames = new ArrayList();
			foreach (AssemblyName name in targetType.Assembly.GetReferencedAssemblies()) {
				Assembly assembly = Assembly.Load(name);
				string fn = Path.GetFileName(assembly.CodeBase);
				if (File.Exists(assemblyDirectory + "\\" + fn)) fn = assemblyDirectory + "\\" + fn;
				if (!compilerParameters.ReferencedAssemblies.Contains(fn)) {
					referencedAssemblyFilenames.Add(fn);
				}
			}
			return (string[])(referencedAssemblyFilenames.ToArray(typeof(string)));
		}

		/// <summary>
		/// Returns null when no interface is given; otherwise it also writes the generated source
		/// out through SaveCurrentCodeGraphToTraceOutputFile.
		/// </summary>
		internal CodeCompileUnit GenerateProxyFromUnloadableAssembly(Type targetClass, Type targetInterface) {
			CodeCompileUnit proxyAssemblyCcu = null;
			if (targetInterface != null) {
				proxyAssemblyCcu = CreateProxyForInterface(targetClass, targetInterface);
				SaveCurrentCodeGraphToTraceOutputFile(proxyAssemblyCcu);
			}
			return proxyAssemblyCcu;
		}

		public static CodeCompileUnit CreateProxyForInterface(Type targetClass, Type targetInterface) {
			// Setup assembly and namespaces
			CodeCompileUnit ccu = new CodeCompileUnit();

			// Declare the namespace
			CodeNamespace ns = new CodeNamespace("Proxy");
			ccu.Namespaces.Add(ns);

			// Declare the namespace imports
			ns.Imports.Add(new CodeNamespaceImport("System"));
			ns.Imports.Add(new CodeNamespaceImport("System.Diagnostics"));
			ns.Imports.Add(new CodeNamespaceImport(targetClass.Namespace));
			if (targetInterface.Namespace != targetClass.Namespace)
				ns.Imports.Add(new CodeNamespaceImport(targetInterface.Namespace));

			// Declare the class
			CodeTypeDeclaration targetProxyClass = new CodeTypeDeclaration(targetClass.Name + "Proxy");
			// The class base type goes first, because C# requires the base class before any
			// interface and the generator emits them in this order.
			CodeTypeReference baseTypeRef = new CodeTypeReference(typeof(RemotedProxyBase));
			targetProxyClass.BaseTypes.Add(baseTypeRef);
			CodeTypeReference baseInterfaceRef = new CodeTypeReference(targetInterface);
			targetProxyClass.BaseTypes.Add(baseInterfaceRef);
			ns.Types.Add(targetProxyClass);

			// The constructor is created here but filled further by GenerateInterfaceEvents, which
			// appends one event subscription per interface event after the _obj assignment.
			CodeConstructor defaultConstructor = GenerateRemotedDefaultConstructor(targetClass, targetInterface);
			targetProxyClass.Members.Add(defaultConstructor);

			targetProxyClass.Members.Add(new CodeMemberField(new CodeTypeReference(targetClass), "_obj"));
			targetProxyClass.Members.Add(GenerateLoadProxiedObjectFromTargetAssembly(targetClass, targetInterface) as CodeTypeMember);

			targetProxyClass.Members.AddRange(GenerateInterfaceProperties(targetClass, targetInterface));
			targetProxyClass.Members.AddRange(GenerateInterfaceMethods(targetClass, targetInterface));
			targetProxyClass.Members.AddRange(GenerateInterfaceEvents(defaultConstructor, targetClass, targetInterface));

			return ccu;
		}

		/// <summary>
		/// Generates roughly public FooProxy() : base() { this._obj = (Foo)this.proxiedObject; }.
		/// The generated class does not declare proxiedObject, so it must be reachable through
		/// RemotedProxyBase for the code to compile. The empty snippet argument makes the generator
		/// write an explicit base() call.
		/// </summary>
		static CodeConstructor GenerateRemotedDefaultConstructor(Type targetClass, Type targetInterface) {
			CodeConstructor constructor = new CodeConstructor();
			constructor.Attributes = MemberAttributes.Public;
			CodeFieldReferenceExpression proxiedObject = new CodeFieldReferenceExpression(new CodeThisReferenceExpression(), "proxiedObject");
			CodeCastExpression createClassInstance = new CodeCastExpression(targetClass, proxiedObject);

			CodeFieldReferenceExpression _obj = new CodeFieldReferenceExpression(new CodeThisReferenceExpression(), "_obj");
			constructor.Statements.Add(new CodeAssignStatement(_obj, createClassInstance));

			constructor.BaseConstructorArgs.Add(new CodeSnippetExpression(""));
			return constructor;
		}

		/// <summary>
		/// GetProperties on an interface returns only members it declares itself, so those of the
		/// interfaces it inherits are added.
		/// </summary>
		static CodeTypeMemberCollection GenerateInterfaceProperties(Type targetClass, Type targetInterface) {
			CodeTypeMemberCollection properties = new CodeTypeMemberCollection();

			// GetInterfaces on an interface returns every interface it inherits, direct or
			// indirect, so one SelectMany covers the whole chain.
			foreach (PropertyInfo pi in targetInterface.GetProperties().Concat(targetInterface.GetInterfaces().SelectMany(i => i.GetProperties()))) {
				CodeMemberProperty metaProperty = new CodeMemberProperty();
				metaProperty.Name = pi.Name;
				metaProperty.Type = new CodeTypeReference(pi.PropertyType);
				metaProperty.HasGet = pi.CanRead;
				metaProperty.HasSet = pi.CanWrite;
				// Public and Final give a non-virtual public member that implicitly implements the
				// interface member with the same signature.
				metaProperty.Attributes = MemberAttributes.Public | MemberAttributes.Final;
				// Index parameters are copied so an indexer keeps its parameter list, and their
				// presence selects the indexer form of the getter and setter below.
				ParameterInfo[] piParameters = pi.GetIndexParameters();
				foreach (ParameterInfo parameter in piParameters) {
					metaProperty.Parameters.Add(new CodeParameterDeclarationExpression(parameter.ParameterType, parameter.Name));
				}

				if (pi.CanRead) {
					if (piParameters.Length == 0) {
						CodeVariableReferenceExpression codeVariableRefExpr = new CodeVariableReferenceExpression("_obj");
						CodePropertyReferenceExpression codePropRefExpr = new CodePropertyReferenceExpression(codeVariableRefExpr, pi.Name);
						CodeMethodReturnStatement codeReturnPropValue = new CodeMethodReturnStatement(codePropRefExpr);
						metaProperty.GetStatements.Add(codeReturnPropValue);
					} else {
						// An indexer getter returns _obj[a, b], passing the parameters by name in
						// declared order; the setter assigns value to the same expression.
						CodeArrayIndexerExpression arrayExpr = new CodeArrayIndexerExpression(new CodeVariableReferenceExpression("_obj"));
						foreach (ParameterInfo parameter in piParameters) {
							arrayExpr.Indices.Add(new CodeVariableReferenceExpression(parameter.Name));
						}
						metaProperty.GetStatements.Add(new CodeMethodReturnStatement(arrayExpr));
					}
				}

				if (pi.CanWrite) {
					if (piParameters.Length == 0) {
						metaProperty.SetStatements.Add(
							new CodeAssignStatement(
								new CodePropertyReferenceExpression(
									new CodeVariableReferenceExpression("_obj"), pi.Name),
								new CodeVariableReferenceExpression("value")));
					} else {
						CodeArrayIndexerExpression array = new CodeArrayIndexerExpression(new CodeVariableReferenceExpression("_obj"));
						foreach (ParameterInfo parameter in piParameters) {
							array.Indices.Add(new CodeVariableReferenceExpression(parameter.Name));
						}
						metaProperty.SetStatements.Add(new CodeAssignStatement(array, new CodeVariableReferenceExpression("value")));
					}
				}

				properties.Add(metaProperty);
			}
			return properties;
		}

		/// <summary>
		/// Generates one forwarding method per interface method, inherited ones included. For
		/// example, bool TryGet(string k, out int v) becomes public bool TryGet(string k, out int
		/// v) { return _obj.TryGet(k, out v); }, and a void method becomes a bare call.
		/// </summary>
		static CodeTypeMemberCollection GenerateInterfaceMethods(Type targetClass, Type targetInterface) {
			CodeTypeMemberCollection methods = new CodeTypeMemberCollection();

			foreach (MethodInfo mi in targetInterface.GetMethods().Concat(targetInterface.GetInterfaces().SelectMany(i => i.GetMethods()))) {
				if ((mi.Attributes & MethodAttributes.SpecialName) == 0) {	// skip events & properties
					CodeMemberMethod metaMethod = new CodeMemberMethod();
					metaMethod.Name = mi.Name;
					metaMethod.Attributes = MemberAttributes.Public | MemberAttributes.Final;
					metaMethod.ReturnType = new CodeTypeReference(mi.ReturnType);

					CodeMethodReturnStatement metaMethodReturn = null;
					CodeMethodInvokeExpression objectInvocation = new CodeMethodInvokeExpression(new CodeVariableReferenceExpression("_obj"), mi.Name);
					if (mi.ReturnType != typeof(void))
						metaMethodReturn = new CodeMethodReturnStatement(objectInvocation);

					foreach (ParameterInfo parameter in mi.GetParameters()) {
						FieldDirection paramDirection = FieldDirection.In;
						Type paramType;
						// A ref or out parameter has a ByRef type such as Int32&, so its element
						// type is declared. IsOut tells out from ref, and the same direction is
						// put on both the declaration and the call argument.
						if (parameter.ParameterType.IsByRef) {
							paramType = parameter.ParameterType.GetElementType();
							if (parameter.IsOut)
								paramDirection = FieldDirection.Out;
							else
								paramDirection = FieldDirection.Ref;
						} else {
							paramType = parameter.ParameterType;
						}
						metaMethod.Parameters.Add(new CodeParameterDeclarationExpression(paramType, parameter.Name) { Direction = paramDirection });
						objectInvocation.Parameters.Add(new CodeDirectionExpression(paramDirection, new CodeArgumentReferenceExpression(parameter.Name)));
					}
					if (metaMethodReturn == null)
						metaMethod.Statements.Add(objectInvocation);
					else
						metaMethod.Statements.Add(metaMethodReturn);
					methods.Add(metaMethod);
				}
			}
			return methods;
		}

		/// <summary>
		/// Generates protected override object LoadProxiedObjectFromTargetAssembly() { return
		/// Activator.CreateInstance(typeof(Foo)); }. Override requires RemotedProxyBase to declare
		/// a matching virtual or abstract member. Activator.CreateInstance(Type) needs a public
		/// parameterless constructor on the target class.
		/// </summary>
		static CodeMemberMethod GenerateLoadProxiedObjectFromTargetAssembly(Type targetClass, Type targetInterface) {
			CodeTypeReference intefaceRef = new CodeTypeReference(targetClass);
			CodeTypeOfExpression typeOf = new CodeTypeOfExpression(targetClass);

			CodeMethodInvokeExpression methodCreateInstance = new CodeMethodInvokeExpression(new CodeTypeReferenceExpression(typeof (System.Activator)), "CreateInstance", typeOf);
			CodeMethodReturnStatement proxyReturn = new CodeMethodReturnStatement(methodCreateInstance);

			CodeMemberMethod miMethod = new CodeMemberMethod();
			miMethod.Name = "LoadProxiedObjectFromTargetAssembly";
			miMethod.ReturnType = new CodeTypeReference(typeof (System.Object));
			miMethod.Attributes = MemberAttributes.Family | MemberAttributes.Override;
			miMethod.Statements.Add(proxyReturn);
			return miMethod;
		}

		/// <summary>
		/// Looks among the interface's own methods for one named GetObjectData and builds a method
		/// with the same signature whose body calls info.SetType(typeof(Foo)). That body compiles
		/// only if the method has a parameter named info. Returns null when there is none; if
		/// several match, the last one found is returned.
		/// </summary>
		static CodeMemberMethod GenerateSerializableFromTargetAssembly(Type targetClass, Type targetInterface) {
			CodeTypeReference intefaceRef = new CodeTypeReference(targetClass);
			CodeTypeOfExpression typeOf = new CodeTypeOfExpression(targetClass);

			CodeMemberMethod miMethod = null;
			foreach (MethodInfo mi in targetInterface.GetMethods()) {
				if ((mi.Attributes & MethodAttributes.SpecialName) == 0 && string.Compare(mi.Name, "GetObjectData", false) == 0) {
					miMethod = new CodeMemberMethod();
					miMethod.Name = mi.Name;
					miMethod.Attributes = MemberAttributes.Public | MemberAttributes.Final;
					miMethod.ReturnType = new CodeTypeReference(mi.ReturnType);

					CodeMethodReturnStatement methodReturn = null;
					CodeMethodInvokeExpression methodSetType = new CodeMethodInvokeExpression(new CodeVariableReferenceExpression("info") ,"SetType", typeOf);
					if (mi.ReturnType != typeof(void))
						methodReturn = new CodeMethodReturnStatement(methodSetType);

					foreach (ParameterInfo parameter in mi.GetParameters()) {
						FieldDirection paramDirection = FieldDirection.In;
						Type paramType;
						if (parameter.ParameterType.IsByRef) {
							paramType = parameter.ParameterType.GetElementType();
							if (parameter.IsOut)
								paramDirection = FieldDirection.Out;
							else
								paramDirection = FieldDirection.Ref;
						} else {
							paramType = parameter.ParameterType;
						}
						miMethod.Parameters.Add(new CodeParameterDeclarationExpression(paramType, parameter.Name) { Direction = paramDirection });
					}
					if (methodReturn == null)
						miMethod.Statements.Add(methodSetType);
					else
						miMethod.Statements.Add(methodReturn);
				}
			}
			return miMethod;
		}

		/// <summary>
		/// For each event, declares a public event of the same handler type and a private
		/// On&lt;event name&gt; method that re-raises it. It also adds a constructor statement that
		/// subscribes that method to _obj's event. For EventHandler Changed: OnChanged(object
		/// sender, EventArgs e) { EventHandler eventDelegate = Changed; if (eventDelegate != null)
		/// eventDelegate(this, e); }.
		/// </summary>
		static CodeTypeMemberCollection GenerateInterfaceEvents(CodeConstructor constructor, Type targetClass, Type targetInterface) {
			const string eventSubscriberMethodNamePrefix = "On";
			CodeTypeMemberCollection events = new CodeTypeMemberCollection();

			foreach (EventInfo ei in targetInterface.GetEvents().Concat(targetInterface.GetInterfaces().SelectMany(i => i.GetEvents()))) {
				if (!ei.IsSpecialName) {
					CodeMemberEvent metaEvent = new CodeMemberEvent();
					metaEvent.Attributes = MemberAttributes.Public | MemberAttributes.Final;
					metaEvent.Name = ei.Name;
					metaEvent.Type = new CodeTypeReference(ei.EventHandlerType);
					events.Add(metaEvent);

					CodeMemberMethod metaEventSubscriberMethod = new CodeMemberMethod();
					metaEventSubscriberMethod.Name = eventSubscriberMethodNamePrefix + ei.Name;
					metaEventSubscriberMethod.Attributes = MemberAttributes.Private | MemberAttributes.Final;
					metaEventSubscriberMethod.ReturnType = new CodeTypeReference(typeof(void));

					CodeDelegateInvokeExpression delegateInvocation = new CodeDelegateInvokeExpression(new CodeVariableReferenceExpression("eventDelegate"));

					foreach (ParameterInfo parameter in ei.EventHandlerType.GetMethod("Invoke").GetParameters()) {
						FieldDirection paramDirection = FieldDirection.In;
						Type paramType;
						if (parameter.ParameterType.IsByRef) {
							paramType = parameter.ParameterType.GetElementType();
							if (parameter.IsOut)
								paramDirection = FieldDirection.Out;
							else
								paramDirection = FieldDirection.Ref;
						} else {
							paramType = parameter.ParameterType;
						}

						metaEventSubscriberMethod.Parameters.Add(new CodeParameterDeclarationExpression(paramType, parameter.Name) { Direction = paramDirection });
						// A parameter exactly of type object and named sender is replaced by this,
						// so handlers see the proxy, not the wrapped object, as sender.
						if (parameter.ParameterType == typeof(object) && parameter.Name == "sender" && !parameter.ParameterType.IsByRef) {
							delegateInvocation.Parameters.Add(new CodeThisReferenceExpression());
						} else {
							delegateInvocation.Parameters.Add(new CodeDirectionExpression(paramDirection, new CodeArgumentReferenceExpression(parameter.Name)));
						}
					}

					// Copying the event to a local before the null check keeps the call from
					// hitting null if the last handler unsubscribes in between.
					metaEventSubscriberMethod.Statements.Add(new CodeVariableDeclarationStatement(ei.EventHandlerType, "eventDelegate", new CodeVariableReferenceExpression(ei.Name)));
					metaEventSubscriberMethod.Statements.Add(new CodeConditionStatement(new CodeBinaryOperatorExpression(new CodeVariableReferenceExpression("eventDelegate"), CodeBinaryOperatorType.IdentityInequality, new CodePrimitiveExpression(null)), new CodeExpressionStatement(delegateInvocation)));
					events.Add(metaEventSubscriberMethod);

					// These statements follow the _obj assignment already in the constructor, so
					// _obj is set before anything subscribes to it.
					constructor.Statements.Add(new CodeAttachEventStatement(new CodeEventReferenceExpression(new CodeVariableReferenceExpression("_obj"), ei.Name), new CodeMethodReferenceExpression(new CodeThisReferenceExpression(), metaEventSubscriberMethod.Name)));
				}
			}
			return events;
		}

		/// <summary>
		/// Writes the generated C# to ACLM_GeneratedProxy.cs in the TEMP folder and overwrites it
		/// each time, so only the most recent proxy's source is kept.
		/// </summary>
		static void SaveCurrentCodeGraphToTraceOutputFile(CodeCompileUnit ccu) {

			CodeDomProvider provider = CodeDomProvider.CreateProvider("CSharp");
			string tmpdir = System.Environment.GetEnvironmentVariable("TEMP");
			StreamWriter sourceFile = new StreamWriter(tmpdir + "/ACLM_GeneratedProxy.cs", false);
			provider.GenerateCodeFromCompileUnit(ccu, sourceFile, new CodeGeneratorOptions());
			sourceFile.Close();
		}
	}
	#endregion

}
