using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Xml;
using formulaModuleInterface;
using formulaParser;

namespace InputFieldModule
{
    /// <summary>
    /// The "Поле ввода" module: a text box for the user's part of the formula, followed by a
    /// panel for the modules nested in it.
    /// </summary>
    public class InputField : UserControl, formulaModule
    {
        private readonly TextBox text = new TextBox() { MinWidth = 30, VerticalAlignment = VerticalAlignment.Center };
        private readonly StackPanel nested = new StackPanel() { Orientation = Orientation.Horizontal };

        public InputField()
        {
            StackPanel panel = new StackPanel() { Orientation = Orientation.Horizontal };
            panel.Children.Add(text);
            panel.Children.Add(nested);
            Content = panel;
            MenuItem remove = new MenuItem() { Header = "Удалить" };
            remove.Click += (sender, e) => removeModule();
            text.ContextMenu = new ContextMenu();
            text.ContextMenu.Items.Add(new MenuItem() { Command = ApplicationCommands.Cut });
            text.ContextMenu.Items.Add(new MenuItem() { Command = ApplicationCommands.Copy });
            text.ContextMenu.Items.Add(new MenuItem() { Command = ApplicationCommands.Paste });
            text.ContextMenu.Items.Add(remove);
        }

        public string getName()
        {
            return "Поле ввода";
        }

        public string getInternalName()
        {
            return "inputField";
        }

        public void addControl(formulaModule module, bool restoring)
        {
            nested.Children.Add(module as UIElement);
        }

        public bool focused()
        {
            return text.IsKeyboardFocused;
        }

        public string getString()
        {
            string result = text.Text;
            foreach (formulaModule module in nested.Children)
                result += module.getString();
            return result;
        }

        public void serialize(XmlWriter writer)
        {
            writer.WriteStartElement("node");
            writer.WriteAttributeString("type", getInternalName());
            writer.WriteAttributeString("text", text.Text);
            foreach (formulaModule module in nested.Children)
                module.serialize(writer);
            writer.WriteEndElement();
        }

        /// <summary>Reads its own node, then creates, registers and restores each nested module.</summary>
        public void restore(XmlReader reader)
        {
            reader.Read();
            text.Text = reader.GetAttribute("text");
            while (reader.Read())
            {
                if (reader.NodeType != XmlNodeType.Element || reader.LocalName != "node") continue;
                formulaModule module = App.createNew(reader.GetAttribute("type"));
                using (XmlReader subtree = reader.ReadSubtree())
                {
                    if (module == null) continue;
                    MainWindow.add2addedList(module);
                    addControl(module, true);
                    module.restore(subtree);
                }
            }
        }

        /// <summary>Takes the module off its parent and out of the editor's list.</summary>
        private void removeModule()
        {
            Panel parent = Parent as Panel;
            if (parent != null) parent.Children.Remove(this);
            MainWindow.remove(this);
        }
    }
}
