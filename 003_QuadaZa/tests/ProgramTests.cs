/*
 * Runs the built QuadaZa.exe as a child process and checks what it prints for the right and a
 * wrong number of arguments.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace QuadaZa.Tests
{
    public class ProgramTests
    {
        // Runs QuadaZa.exe under Mono in a folder of its own and gives what it printed.
        private static string Run(params string[] args)
        {
            // A fresh temporary folder as working directory keeps whatever each run writes apart,
            // and it is deleted afterwards.
            string folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName;
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QuadaZa.exe");
            var info = new ProcessStartInfo("mono", "\"" + exe + "\" " + string.Join(" ", args.Select(a => "\"" + a + "\"")))
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                WorkingDirectory = folder
            };
            using (var process = Process.Start(info))
            {
                // Standard output is read to the end before WaitForExit, so a full pipe cannot
                // block the child.
                string output = process.StandardOutput.ReadToEnd();
                process.WaitForExit();
                Directory.Delete(folder, true);
                // The exit code is expected to be 0 even when the program refuses its arguments.
                Assert.Equal(0, process.ExitCode);
                return output.Trim();
            }
        }

        [Fact]
        public void FifteenArgumentsGetTheAnswerOfGetCBG()
        {
            // With fifteen arguments, the expected answer is the licence message.
            Assert.Equal("License Expired. Please Contact Fabrikam.",
                Run("1", "2024-01-01", "2024-01-05", "1980-01-01", "0", "2", "1", "K35.8", "", "30", "30", "None", "None", "None", "None"));
        }

        [Fact]
        public void AnyOtherCountIsRefused()
        {
            Assert.Equal("Invalid Parameters", Run("1", "2024-01-01"));
        }
    }
}
