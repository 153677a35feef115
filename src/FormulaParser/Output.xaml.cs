/*
 * Modal text viewer: the constructor puts the given text into outTb, OK closes the window, and the
 * save button writes that text to a chosen .txt file.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using System.IO;
using System.Windows.Forms;

namespace formulaParser
{
    /// <summary>
    /// Логика взаимодействия для Output.xaml
    /// </summary>
    public partial class Output : Window
    {
        public Output(string text)
        {
            InitializeComponent();
            outTb.Text = text;
        }

        private void okBtn_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        private void save2File_Click(object sender, RoutedEventArgs e)
        {
            SaveFileDialog sfd = new SaveFileDialog();
            sfd.Filter = "Текстовый файлы (*.txt) | *.txt";
            if (sfd.ShowDialog() != System.Windows.Forms.DialogResult.OK) return;
            // StreamWriter writes UTF-8, and WriteLine adds a line break after the text.
            using (TextWriter tw = new StreamWriter(sfd.FileName))
            {
                tw.WriteLine(outTb.Text);
                tw.Flush();
            }
        }
    }
}
