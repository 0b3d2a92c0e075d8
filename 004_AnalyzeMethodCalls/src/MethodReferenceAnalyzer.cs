/*
 * Loads a library through the Reflector code model and prints every method of every type, followed
 * by its instructions when it has a body.
 */
using System;

namespace AnalyzeMethodCalls {
	class MethodReferenceAnalyzer {
		[STAThread]
		static void Main(string[] args) {
			try {
				Console.WriteLine("\nStart method reference analysis\n");
				
				IServiceProvider manager = new Reflector.Application(null);
				// The loader comes from this application's service provider.
				Reflector.CodeModel.IAssemblyLoader assemblyLoader = (Reflector.CodeModel.IAssemblyLoader)manager.GetService(typeof(Reflector.CodeModel.IAssemblyLoader));
				// Resolved against the working directory, three folders up.
				Reflector.CodeModel.IAssembly assembly = assemblyLoader.LoadFile(@"..\..\..\CombinationsLib.dll");
				Console.WriteLine("Assembly: " + assembly.ToString());
				
				foreach (Reflector.CodeModel.IModule module in assembly.Modules) {
					foreach (Reflector.CodeModel.ITypeDeclaration type in module.Types) {
						foreach (Reflector.CodeModel.IMethodDeclaration method in type.Methods) {
							Console.WriteLine("Method: " + method);
							// Methods whose Body is not an IMethodBody print only their name.
							if (method.Body is Reflector.CodeModel.IMethodBody) {
								foreach (Reflector.CodeModel.IInstruction instruction in ((Reflector.CodeModel.IMethodBody)method.Body).Instructions) {
									Console.WriteLine(instruction);
								}
							}
						}
					}
				}
				
				// Skipped on error, leaving the assembly loaded.
				assemblyLoader.Unload(assembly);
			} catch (Exception ex) {
				Console.WriteLine("Fatal error: " + ex.Message);
				// After an error this waits here, then again after Done.
				Console.ReadLine();
			}
			
			Console.WriteLine("\nDone");
			Console.ReadLine();
		}
	}
}
