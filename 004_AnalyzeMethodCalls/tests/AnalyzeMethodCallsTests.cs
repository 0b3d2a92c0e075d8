/*
 * Tests the method analyzer end to end. It compiles a small CombinationsLib.dll into a temporary
 * root, runs the program under mono three folders below that root, and presses Enter twice. The
 * checks cover the printed assembly name, each method's name, and each method's IL lines.
 */
using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.IO;
using Xunit;

public class AnalyzeMethodCallsTests
{
	// Runs the program as a user does, three folders below root, pressing Enter twice.
	static string Run(string root)
	{
		string work = Directory.CreateDirectory(Path.Combine(root, "a", "b", "c")).FullName;
		var psi = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AnalyzeMethodCalls.exe") + "\"")
		{ WorkingDirectory = work, UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true };
		psi.EnvironmentVariables["MONO_IOMAP"] = "all";
		using (var p = Process.Start(psi))
		{
			// Two newlines answer two prompts; closing the input makes any further read see end of
			// input.
			p.StandardInput.Write("\n\n");
			p.StandardInput.Close();
			string output = p.StandardOutput.ReadToEnd();
			p.WaitForExit();
			return output;
		}
	}

	static string NewRoot()
	{
		return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName;
	}

	[Fact]
	public void PrintsMethodsWithTheirInstructions()
	{
		string root = NewRoot();
		// No references are given and GenerateExecutable stays false, so the output is a library.
		var options = new CompilerParameters(new string[0], Path.Combine(root, "CombinationsLib.dll"));
		Assert.False(CodeDomProvider.CreateProvider("CSharp").CompileAssemblyFromSource(options,
			"public abstract class Combinations { public static int Count(int n, int k) { return n * k; } public abstract void Next(); }").Errors.HasErrors);
		string output = Run(root).Replace("\r", "");
		Assert.Contains("Assembly: CombinationsLib, Version=0.0.0.0", output);
		// Count is static, so its arguments are ldarg.0 and ldarg.1.
		Assert.Contains("Method: System.Int32 Combinations::Count(System.Int32,System.Int32)\nIL_0000: ldarg.0\nIL_0001: ldarg.1\nIL_0002: mul\nIL_0003: ret\n", output);
		// Next is abstract and has no body, so its method line is followed only by the blank line
		// before Done.
		Assert.Contains("Method: System.Void Combinations::Next()\n\nDone", output);
	}

	[Fact]
	public void MissingLibraryIsFatalAndStillDone()
	{
		// An empty root has no library, so loading fails, yet the output must still end with Done.
		string output = Run(NewRoot());
		Assert.Contains("Fatal error: ", output);
		Assert.EndsWith("Done\n", output.Replace("\r", ""));
	}
}
