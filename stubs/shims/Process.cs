// Stand-in shim, compiled only off Windows, not the framework's Process: Mono's shell-execute never
// runs xdg-open for a document, so Start(file) hands the file to xdg-open (Debian's xdg-utils),
// which opens it in the desktop's program for it. The other members the part calls hand on to
// System.Diagnostics.Process. In the global namespace, so it is found before `using System.Diagnostics`.
internal class Process
{
    private readonly System.Diagnostics.Process process;

    public Process() : this(new System.Diagnostics.Process())
    {
    }

    private Process(System.Diagnostics.Process process)
    {
        this.process = process;
    }

    public static Process Start(string fileName)
    {
        var info = new System.Diagnostics.ProcessStartInfo("xdg-open", "\"" + fileName.Replace('\\', '/') + "\"") { UseShellExecute = false };
        return new Process(System.Diagnostics.Process.Start(info));
    }

    public static Process[] GetProcessesByName(string processName)
    {
        return System.Array.ConvertAll(System.Diagnostics.Process.GetProcessesByName(processName), p => new Process(p));
    }

    public void Kill()
    {
        process.Kill();
    }
}
