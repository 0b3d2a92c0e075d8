/*
 * Stand-in for the Reflector code model, which can't be had here: only the members that
 * AnalyzeMethodCalls calls. The file is read by Mono.Cecil; each class wraps the Cecil object.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Mono.Cecil;
using Mono.Cecil.Cil;
using Reflector.CodeModel;

namespace Reflector
{
	// Gives the assembly loader, and asks the parent for any other service.
	public class Application : IServiceProvider
	{
		private readonly IServiceProvider parent;
		private readonly IAssemblyLoader loader = new AssemblyLoader();

		public Application(IServiceProvider parent)
		{
			this.parent = parent;
		}

		public object GetService(Type serviceType)
		{
			if (serviceType == typeof(IAssemblyLoader))
				return loader;
			return parent == null ? null : parent.GetService(serviceType);
		}
	}

	class AssemblyLoader : IAssemblyLoader
	{
		public IAssembly LoadFile(string location)
		{
			return new Assembly(AssemblyDefinition.ReadAssembly(location));
		}

		public void Unload(IAssembly value)
		{
			((Assembly)value).Definition.Dispose();
		}
	}

	class Assembly : IAssembly
	{
		public readonly AssemblyDefinition Definition;
		public Assembly(AssemblyDefinition definition) { Definition = definition; }
		public IEnumerable<IModule> Modules { get { return Definition.Modules.Select(m => (IModule)new Module(m)); } }
		public override string ToString() { return Definition.FullName; }
	}

	class Module : IModule
	{
		private readonly ModuleDefinition module;
		public Module(ModuleDefinition module) { this.module = module; }
		public IEnumerable<ITypeDeclaration> Types { get { return module.GetTypes().Select(t => (ITypeDeclaration)new TypeDeclaration(t)); } }
	}

	class TypeDeclaration : ITypeDeclaration
	{
		private readonly TypeDefinition type;
		public TypeDeclaration(TypeDefinition type) { this.type = type; }
		public IEnumerable<IMethodDeclaration> Methods
		{
			get { return type.Methods.Select(m => (IMethodDeclaration)new MethodDeclaration(m)); }
		}
	}

	class MethodDeclaration : IMethodDeclaration
	{
		private readonly MethodDefinition method;
		public MethodDeclaration(MethodDefinition method) { this.method = method; }
		// Null where the method has no body, as an abstract method.
		public object Body { get { return method.HasBody ? new MethodBody(method.Body) : null; } }
		public override string ToString() { return method.FullName; }
	}

	class MethodBody : IMethodBody
	{
		private readonly Mono.Cecil.Cil.MethodBody body;
		public MethodBody(Mono.Cecil.Cil.MethodBody body) { this.body = body; }
		public IEnumerable<IInstruction> Instructions { get { return body.Instructions.Select(i => (IInstruction)new CodeInstruction(i)); } }
	}

	class CodeInstruction : IInstruction
	{
		private readonly Instruction instruction;
		public CodeInstruction(Instruction instruction) { this.instruction = instruction; }
		public override string ToString() { return instruction.ToString(); }
	}
}

namespace Reflector.CodeModel
{
	public interface IAssemblyLoader
	{
		IAssembly LoadFile(string location);
		void Unload(IAssembly value);
	}

	public interface IAssembly { IEnumerable<IModule> Modules { get; } }
	public interface IModule { IEnumerable<ITypeDeclaration> Types { get; } }
	public interface ITypeDeclaration { IEnumerable<IMethodDeclaration> Methods { get; } }
	public interface IMethodDeclaration { object Body { get; } }
	public interface IMethodBody { IEnumerable<IInstruction> Instructions { get; } }
	public interface IInstruction { }
}
