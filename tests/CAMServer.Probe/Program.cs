using System;
using CAMServer;

// Test helper: attaches as the add-on named in args[0] and prints the product attached to, or
// the refusal's message (exit code 1).
static class Program
{
    static int Main(string[] args)
    {
        try
        {
            Console.WriteLine(CAMAttach.GetInstance((Addon)Enum.Parse(typeof(Addon), args[0])).CAMProductName);
            return 0;
        }
        catch (Exception e)
        {
            Console.WriteLine(e.Message);
            return 1;
        }
    }
}
