using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using IxtaLin;
using IxtaLin.Tests;
using Xunit;

namespace DorneMex.Tests
{
    /// <summary>The installation of IxtaLin.Tests (service, processor and stand-ins in the test folder).</summary>
    [CollectionDefinition("service")]
    public class ServiceCollection : ICollectionFixture<ServiceFixture>
    {
    }

    /// <summary>
    /// Answers the modal dialogs that a job opens on this thread: answer sees each new one (it may
    /// fill it in, or click one of its buttons later) and returns the result to close it with, or
    /// null to leave it open. Seen keeps each dialog's message (a message box's text, else its caption).
    /// </summary>
    internal sealed class Dialogs : IDisposable
    {
        private static readonly FieldInfo MessageText = typeof(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic)?.GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);

        public readonly List<string> Seen = new List<string>();
        private readonly HashSet<Form> known = new HashSet<Form>();
        private readonly Timer timer = new Timer { Interval = 200 };

        public Dialogs(Func<Form, DialogResult?> answer)
        {
            timer.Tick += delegate
            {
                foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                {
                    if (known.Add(f))
                        Seen.Add(Text(f));
                    DialogResult? result = answer(f);
                    if (result.HasValue)
                        f.DialogResult = result.Value;
                }
            };
            timer.Start();
        }

        public static string Text(Form f)
        {
            return (MessageText != null && MessageText.DeclaringType.IsInstanceOfType(f) ? MessageText.GetValue(f) as string : null) ?? f.Text;
        }

        /// <summary>Clicks the button from the dialog's own message loop, so that what it opens is answered too.</summary>
        public static void Click(Button button)
        {
            button.FindForm().BeginInvoke((Action)button.PerformClick);
        }

        public void Dispose()
        {
            timer.Dispose();
        }
    }

    /// <summary>The register that the console's jobs work for (Renvolia.ini's Location and Register).</summary>
    internal sealed class AtRegister : IDisposable
    {
        public AtRegister(string location, string register)
        {
            GlobalProperties.Location = location;
            GlobalProperties.Register = register;
        }

        public void Dispose()
        {
            GlobalProperties.Location = string.Empty;
            GlobalProperties.Register = string.Empty;
        }
    }
}
