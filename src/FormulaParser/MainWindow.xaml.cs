/*
 * Hosts the formula editor. Each module menu click inserts a fresh module, either into
 * formulaPanel or into the module that had focus when the menu opened. The static addedList and
 * curModule drive focus tracking and the border colour. The formula text is the concatenation of
 * getString over the panel's direct children. That text is shown, printed as Unicode codes,
 * evaluated by Calculate.calc after prompting for parameter values, or saved to and loaded from
 * XML.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using formulaModuleInterface;
using System.IO;
using System.Windows.Markup;
using System.Windows.Threading;
using System.Xml;
using InputBox;
using formulaParser.Properties;
using System.Diagnostics;


namespace formulaParser
{
    /// <summary>
    /// Логика взаимодействия для MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {

        /// <summary>
        /// Every module inserted at any depth, cleared on load; it is searched to find which module
        /// reports focus.
        /// </summary>
        static List<formulaModule> addedList = new List<formulaModule>();
        /// <summary>
        /// One-shot delay: the tick handler stops the timer, so each Start leads to a single
        /// setFont call a second later.
        /// </summary>
        private DispatcherTimer fontTimer = new DispatcherTimer() { Interval = new TimeSpan(0, 0, 1) };
        /// <summary>
        /// Target container for the next inserted module; null means formulaPanel itself.
        /// </summary>
        private static formulaModule curModule;

        /// <summary>
        /// Filled in Window_Closed, so the formula and its parameters stay readable after the
        /// window has closed.
        /// </summary>
        public String formulaAsText;
        public String formulaParams;

        public MainWindow()
        {
            InitializeComponent();
            loadModules();
            fontTimer.Tick += new EventHandler(fontTimer_Tick);
        }

        void fontTimer_Tick(object sender, EventArgs e)
        {
            fontTimer.Stop();
            setFont();
        }

        /// <summary>
        /// Each menu item's Name holds the module's internal name, which mi_Click passes back to
        /// App.createNew to build a new instance.
        /// </summary>
        void loadModules()
        {
            
            App.myModules = App.getModules();
            
            MenuItem mi;
            foreach (formulaModule fm in App.myModules)
            {
                mi = new MenuItem() { Header = fm.getName(), Name = fm.getInternalName() };
                mi.Click += new RoutedEventHandler(mi_Click);
                modulesMenu.Items.Add(mi);
            }
        }

        /// <summary>
        /// A new instance is created on every click, so the same kind of module can be inserted
        /// many times. The font is applied a second later through the timer.
        /// </summary>
        void mi_Click(object sender, RoutedEventArgs e)
        {
            formulaModule form = App.createNew((sender as MenuItem).Name);
            if (curModule == null)
                formulaPanel.Children.Add(form as Control);
            else
                curModule.addControl(form, false);

            addedList.Add(form);
            fontTimer.Start();
        }

        /// <summary>
        /// Focusing a temporary TextBox and removing it at once pulls keyboard focus out of any
        /// module. Clearing curModule sends the next insert to the top-level panel, and the red
        /// border marks that state.
        /// </summary>
        private void Grid_MouseDown(object sender, MouseButtonEventArgs e)
        {
            TextBox tb = new TextBox();
            formulaPanel.Children.Add(tb);
            tb.Focus();
            formulaPanel.Children.Remove(tb);
            formulaBorder.BorderBrush = Brushes.Red;
            curModule = null;
        }


        private void Window_MouseMove(object sender, MouseEventArgs e)
        {
            brushMainBorder();
        }

        /// <summary>
        /// This method only turns the border black when some module reports focus; red is set
        /// solely in Grid_MouseDown.
        /// </summary>
        private void brushMainBorder()
        {
            foreach (formulaModule module in addedList)
                if (module.focused())
                {
                    formulaBorder.BorderBrush = Brushes.Black;
                    break;
                }
        }

        private void Window_KeyDown(object sender, KeyEventArgs e)
        {
            brushMainBorder();
        }

        private void toTextMenui_Click(object sender, RoutedEventArgs e)
        {
            string result = formulaToText();
            Output o = new Output(result);
            o.Owner = this;
            o.ShowDialog();
        }

        /// <summary>
        /// Every direct child of formulaPanel is cast to formulaModule, so a child that does not
        /// implement it would throw InvalidCastException.
        /// </summary>
        private string formulaToText()
        {
            string result = String.Empty;
            foreach (formulaModule fm in formulaPanel.Children)
                result += fm.getString();
            return result;
        }

        
       
        /// <summary>
        /// Runs before the menu opens, while the edited control still holds focus, and makes the
        /// focused module the insertion target. If none reports focus, curModule keeps its previous
        /// value.
        /// </summary>
        private void modulesMenu_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            formulaBorder.BorderBrush = Brushes.Black;
            foreach (formulaModule module in addedList)
                if (module.focused())
                {
                    curModule = module;
                    break;
                }
        }

        /// <summary>
        /// Drops a module from focus tracking and resets the insertion target to formulaPanel.
        /// </summary>
        public static void remove(formulaModule sender)
        {
            addedList.Remove(sender);
            curModule = null;
        }

        private void MenuItem_Click(object sender, RoutedEventArgs e)
        {
            MessageBox.Show("Модуль работы с формулами\r\nИван Петров, Пётр Сидоров\r\nУчебный проект, 2011", 
                "О программе", MessageBoxButton.OK, MessageBoxImage.Asterisk);
        }

        private void insertSymbol_Click(object sender, RoutedEventArgs e)
        {
            // Opens the Windows Character Map from the System32 folder.
            Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.Windows)+"\\System32\\charmap.exe");
        }

        private void charCodePrint_Click(object sender, RoutedEventArgs e)
        {
            string text = formulaToText();
            string result = "";
            foreach(char c in text)
                result += "\\u" + ((int)c).ToString("X4");
            Output o = new Output(result);
            o.Owner = this;
            o.ShowDialog();
        }

        private void calcFormula_Click(object sender, RoutedEventArgs e)
        {
            // Names are split on semicolons, commas or spaces. par is a second copy that is
            // rewritten into InputBox prompts, while parameters keeps the bare names used as keys.
            // For "x; y" the prompts are *(double)x and *(double)y, and the values are stored
            // under x and y.
            String[] parameters = paramsTb.Text.Split(new string[] { ";", "," , " " }, StringSplitOptions.RemoveEmptyEntries);
            String[] par = paramsTb.Text.Split(new string[]{ ";", ",", " "}, StringSplitOptions.RemoveEmptyEntries);
            Dictionary<String, double> values = new Dictionary<string, double>();
            for (int i = 0; i < parameters.Length; i++)
                par[i] = "*(double)" + parameters[i];
            if (parameters.Length > 0)
            {
                object[] inputs = InputBox.Box.Show("Значения", this, par);
                // An empty answer array ends the handler without calculating.
                if (inputs.Length == 0) return;
                for (int i = 0; i < parameters.Length; i++)
                    values[parameters[i]] = (double)(inputs[i]);
            }
            String err = "";
            double res = Calculate.calc(formulaToText(), values, out err);
            // An empty err means success, and the result is shown in its place, formatted with the
            // current culture.
            if (err == "") err = res.ToString(); 
            Output o = new Output(err);
            o.Owner = this;
            o.ShowDialog();
        }

        private void saveFormulaMenu_Click(object sender, RoutedEventArgs e)
        {

            try
            {
                System.Windows.Forms.SaveFileDialog sfd = new System.Windows.Forms.SaveFileDialog();
                sfd.Filter = "XML файлы (*.xml) | *.xml";
                if (sfd.ShowDialog() != System.Windows.Forms.DialogResult.OK) return;
                XmlWriterSettings xws = new XmlWriterSettings();
                xws.Indent = true;
                xws.IndentChars = "  ";
                xws.NewLineOnAttributes = false;
                using (XmlWriter xw = XmlWriter.Create(sfd.FileName, xws))
                {
                    // This layout is read back by loadFormulaMenu_Click: a formula root, a
                    // parameters node holding the raw parameter text, then one element per direct
                    // child, written by its own serialize.
                    xw.WriteStartElement("node");
                    xw.WriteAttributeString("type", "formula");

                    xw.WriteStartElement("node");
                    xw.WriteAttributeString("type", "parameters");
                    xw.WriteValue(paramsTb.Text);
                    xw.WriteEndElement();

                    foreach (formulaModule fm in formulaPanel.Children)
                        fm.serialize(xw);
                    xw.WriteEndElement();
                    xw.Flush();
                }
            }
            catch
            {
                System.Windows.MessageBox.Show("Не удалось сохранить формулу");
            }
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            foreach (System.Windows.Media.FontFamily ff in System.Windows.Media.Fonts.SystemFontFamilies)
                fontsCb.Items.Add(ff.Source);
            // Selecting index 0 raises SelectionChanged, which applies the first font at once.
            fontsCb.SelectedIndex = 0;
        }

        private void fontsCb_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            setFont();
        }

        private void setFont()
        {
            if (fontsCb.SelectedIndex == -1) return;
            // An empty name makes FindChild return every top-most TextBox under formulaPanel,
            // including those inside modules.
            List<TextBox> fonts = App.FindChild<TextBox>(formulaPanel, "");
            foreach (TextBox tb in fonts)
                tb.FontFamily = new FontFamily(fontsCb.SelectedItem.ToString());
        }
        
        public static void add2addedList(formulaModule fm)
        {
            addedList.Add(fm);
        }
        
        private void loadFormulaMenu_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                System.Windows.Forms.OpenFileDialog ofd = new System.Windows.Forms.OpenFileDialog();
                ofd.Filter = "XML файлы (*.xml) | *.xml";
                if (ofd.ShowDialog() != System.Windows.Forms.DialogResult.OK) return;
                // The formula and tracking state are cleared only after a file has been chosen, so
                // cancelling keeps the current formula.
                formulaPanel.Children.Clear();
                addedList.Clear();
                curModule = null;
                using (XmlReader xr = XmlReader.Create(ofd.FileName))
                {
                    // The reader moves in three stages that match the saved layout: to the formula
                    // root, then to the parameters node, then over every later node element.
                    while (xr.Read())
                    {
                        if (xr.NodeType == XmlNodeType.Element)
                            if (xr.LocalName == "node")
                                if (xr.GetAttribute("type") == "formula")
                                    break;
                    }

                    while (xr.Read())
                    {

                        if (xr.NodeType == XmlNodeType.Element)
                            if (xr.LocalName == "node")
                                if (xr.GetAttribute("type") == "parameters")
                                {
                                    paramsTb.Text = xr.ReadElementContentAsString();
                                    break;
                                }
                    }
                    
                    while (xr.Read())
                    {
                        if (xr.NodeType == XmlNodeType.Element)
                        {
                            if (xr.LocalName == "node")
                            {
                                // The type attribute holds an internal name. For an unknown name,
                                // the subtree is read and closed so the reader moves past it. A
                                // known module is added to the panel and to the tracking list,
                                // then restores itself from its own subtree.
                                formulaModule fm = App.createNew(xr.GetAttribute("type"));
                                
                                if (fm == null)
                                    xr.ReadSubtree().Close();
                                else
                                {
                                    formulaPanel.Children.Add(fm as Control);
                                    addedList.Add(fm);
                                    fm.restore(xr.ReadSubtree());
                                }
                            }
                        }
                    }
                }
                // Applies the selected font a second later to the text boxes inside the restored
                // modules.
                fontTimer.Start();
            }
            catch
            {
                System.Windows.MessageBox.Show("Не удалось загрузить формулу");
            }
        }

        private void MenuItem_Click_1(object sender, RoutedEventArgs e)
        {
            String help = "  Для начала работы с модулем зайдите в меню Конструктор и выберите необходимый компонент для формулы. Возможности программы начните изучать с компонента Поле ввода. Выбранный элемент тут же появится в графическом окне. Наведите курсор мыши на появившееся поле ввода и начните вводить формулу."
                + "\r\n    Работа с остальными элементами в меню Конструктор аналогична."
                + "\r\n    Для вывода введенной формулы нажмите меню Действия, затем Вывод формулы."
                + "\r\n    Для подсчета значения формулы нажмите Действия, затем Вычислить. Если формула не имеет параметров, расчет будет произведен автоматически. В противном случае в скобках рядом со словом ФОРМУЛА через запятую либо точкой с запятой введите переменные, от которых зависит формула, затем модуль попросит ввести значения переменным после нажатия в меню Вычислить."
                + "\r\n    Для сохранения формулы нажмите меню Действия-Сохранить."
                + "\r\n    Для загрузки сохраненной формулы нажмите Действия-Загрузить."
                + "\r\n    Меню Действия-Конструктор выводит коды введенных символов в кодировке Юникод (в случае возникновении проблем с отображением символов в других кодировках или шрифтах)";
            Output o = new Output(help);
            o.Owner = this;
            o.ShowDialog();
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            formulaAsText = formulaToText();
            formulaParams = paramsTb.Text;
        }

        /// <summary>
        /// Prompts for values and evaluates like calcFormula_Click, but for a formula and owner
        /// window given by the caller. The array is cloned, so the caller's names are not rewritten
        /// into prompts. An empty answer returns 0 with an error message.
        /// </summary>
        public double calculate(String formula, Window owner, out String error, params String[] parameters)
        {
            String[] par = parameters.Clone() as String[];
            Dictionary<String, double> values = new Dictionary<string, double>();
            for (int i = 0; i < parameters.Length; i++)
                par[i] = "*(double)" + parameters[i];
            if (parameters.Length > 0)
            {
                object[] inputs = InputBox.Box.Show("Значения", owner, par);
                if (inputs.Length == 0) { error = "Значения не получены"; return 0.0; }
                for (int i = 0; i < parameters.Length; i++)
                    values[parameters[i]] = (double)(inputs[i]);
            }
            return Calculate.calc(formula, values, out error);
        }
    }
}
