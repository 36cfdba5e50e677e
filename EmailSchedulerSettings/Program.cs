using System;
using System.Windows.Forms;

namespace EmailSchedulerSettings
{
static class Program
{
/// <summary>
/// The main entry point for the application.
/// </summary>
[MTAThread]
static void Main(string[] args)
{
// Runs the message loop until Form1 closes, then Main returns.
Application.Run(new Form1());
}
}
}
