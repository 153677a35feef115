using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows;


namespace formulaParser
{
    /// <summary>
    /// Evaluates a formula by textual rewriting: each function call, then each variable, then each
    /// binary operator is replaced in the string by its computed number until only one number
    /// remains.
    /// </summary>
    class Calculate /* класс для расчета мат. выражений */
    {
        /* Список поддерживаемых операций */
        static String[] _operators = new String[] { "arcsin", "asin", "arccos", "acos", "arctg", "atg", "arcctg", "actg", "sin", "cos", "tan", "ctg", "ln", "lg", "" };
        /* Числа в выражении пишутся и читаются с запятой при любой культуре */
        static NumberFormatInfo _format = new NumberFormatInfo() { NumberDecimalSeparator = "," };

        /**
        * Алгоритм простой:
        * 1 - производим вычисления тригонометрических функций
        * 2 - подставляем введенные значения параметров (в символы f, t, etc.)
        * 3 - просматриваем выражение слева - направо, найдя "^" производим возведение в степень, и т.д.
        * Вычисления заканчиваются тогда, когда в выражении не останется ни одного оператора
        */
        public static double calc(String str, Dictionary<String, double> values, out String error)
        {
            error = "";
            if (!values.ContainsKey("pi")) values.Add("pi", Math.PI);
            if (!values.ContainsKey("e")) values.Add("e", Math.E);
            // Decimal points become commas so literals match the comma separator that
            // getValuesFromStr scans for and that every number written back into the string uses.
            str = str.Replace(".", ",");
            // Operator order matters: longer names such as "arcsin" come before "sin" so the
            // shorter name is not matched inside the longer one.
            foreach (String op in _operators) /* просматриваем каждый оператор */
            {
                int start = str.IndexOf(op + "(", StringComparison.CurrentCultureIgnoreCase);
                while (start >= 0) /* если он есть в строке, производим вычисления */
                {
                    // Measured from the opening parenthesis; for "sin(30)" with start 0, begin is
                    // 3 and len is 3, so the argument "30" is Substring(4, 2).
                    int len = findLenCloseScope(str, start + op.Length);
                    if (len < 0) { error = "Не закрыта скобка"; return 0.0; }
                    double value = calc(str.Substring(start + op.Length + 1, len - 1), values, out error); /* рекурсивный вызов для полчения значения аргумента оператора */
                    if (error.CompareTo("") != 0) return 0.0;
                    // Inverse functions return degrees and direct functions take degrees, e.g.
                    // sin(30) gives 0,5 and asin(0,5) gives 30.
                    if (op == "arcsin" || op == "asin") value = Math.Asin(value) * 180.0 / Math.PI;
                    if (op == "arccos" || op == "acos") value = Math.Acos(value) * 180.0 / Math.PI;
                    if (op == "arctg" || op == "atg") value = Math.Atan(value) * 180.0 / Math.PI;
                    if (op == "arcctg" || op == "actg") value = Math.Atan(1 / value) * 180.0 / Math.PI;
                    if (op == "sin") value = Math.Sin(value * Math.PI / 180.0);
                    if (op == "cos") value = Math.Cos(value * Math.PI / 180.0);
                    if (op == "tan") value = Math.Tan(value * Math.PI / 180.0);
                    if (op == "ctg") value = 1 / Math.Tan(value * Math.PI / 180.0);
                    if (op == "ln") value = Math.Log(value, Math.E);
                    if (op == "lg") value = Math.Log10(value);
                    int end = start + op.Length + len + 1;
                    // The whole call, name plus parentheses, is replaced by its value, then the
                    // search restarts because the string length has changed.
                    str = str.Substring(0, start) + value.ToString(_format) + str.Substring(end, str.Length - end);
                    start = str.IndexOf(op + "(", StringComparison.CurrentCultureIgnoreCase);
                }
            }
            List<String> _listOps = new List<String> { "^", "*/%", "+-" };
            // Each key is replaced wherever it occurs as a substring, so a key contained in
            // another name or function word is also substituted.
            foreach (String k in values.Keys) 
            {
                String val = values[k].ToString(_format);
                int start = str.IndexOf(k, StringComparison.CurrentCultureIgnoreCase);
                while (start >= 0) /* если он есть в строке, производим вычисления */
                {
                    str = str.Substring(0, start) + val + str.Substring(start + k.Length, str.Length - start - k.Length);
                    start = str.IndexOf(k, start + val.Length, StringComparison.CurrentCultureIgnoreCase);
                }
            }
            // Operators are reduced by precedence, '^' first and from the right; then '*', '/' and
            // '%' together, and last '+' and '-' together, each from the left.
            foreach (String ops in _listOps)
            {
                int pos = ops == "^" ? str.LastIndexOf('^') : str.IndexOfAny(ops.ToCharArray(), Math.Min(1, str.Length));
                // Position 0 is not treated as an operator, so a leading minus stays as the sign
                // of the number.
                while (pos > 0)
                {
                    char op = str[pos];
                    double val1 = 0, val2 = 0;
                    int cut_start = 0, cut_end = 0;
                    getValuesFromStr(str, pos, out cut_start, out cut_end, out val1, out val2, out error);
                    if (error.CompareTo("") != 0) return 0.0;
                    if (op == '^') val1 = Math.Pow(val1, val2);
                    if (op == '*') val1 = (val1 * val2);
                    if (op == '/') val1 = (val1 / val2);
                    if (op == '+') val1 = (val1 + val2);
                    if (op == '-') val1 = (val1 - val2);
                    if (op == '%') val1 = (val1 % val2);
                    // The operator and both operands, from cut_start to cut_end, are replaced by
                    // the result.
                    str = str.Substring(0, cut_start) + val1.ToString(_format) + str.Substring(cut_end, str.Length - cut_end);
                    pos = ops == "^" ? str.LastIndexOf('^') : str.IndexOfAny(ops.ToCharArray(), Math.Min(1, str.Length));
                }
            }
            double res = 0.0;
            // Whatever text remains must parse as a single number with a decimal comma;
            // otherwise an error message is returned with 0.
            bool isDouble = double.TryParse(str, NumberStyles.Float, _format, out res);
            if(!isDouble) error = "Ошибка при конвертации";
            return res;
        }

        /**
         * Вспомогательный метод разделяющий секцию параметров формулы
        */
        private static void getValuesFromStr(String str, int pos, out int cut_start, out int cut_end, out double val1, out double val2, out String error)
        {
            val1 = val2 = 0;
            cut_start = cut_end = -1;
            error = "";
            int cnt = 0;
            bool hasDot = false;
            for (int i = pos - 1; i >= 0; i--)
            {
                // Digits are read right to left, so pow is the place value; for "12,5" the digits
                // build 125 and the comma then divides by 10 once, giving 12,5.
                int pow = pos - 1 - i;
                if (hasDot) /* работаем с десятичными дробями */
                {
                    pow = cnt;
                    cnt++;
                }
                if (str[i] == ',') 
                {
                    if(hasDot) 
                    {
                        error = "Неверно задано число, возможно в нем лишняя запятая";
                        return;
                    }
                    hasDot = true;
                    val1 /= Math.Pow(10, pow);
                    continue;
                }
                if (str[i] >= '0' && str[i] <= '9') val1 = (str[i] - '0') * Math.Pow(10, pow) + val1;
                else
                {
                    cut_start = i + 1;
                    // A minus at the start or right after another operator is the operand's sign.
                    if (str[i] == '-' && (i == 0 || "^*/%+-".IndexOf(str[i - 1]) >= 0))
                    {
                        val1 = -val1;
                        cut_start = i;
                    }
                    break;
                }
            }
            // No non-digit was met, so the left operand starts at the beginning of the string.
            if (cut_start < 0) cut_start = 0;
            hasDot = false;
            cnt = 0;
            int sign = 1;
            for (int i = pos + 1; i < str.Length; i++)
            {
                if (str[i] == ',')
                {
                    if (hasDot)
                    {
                        error = "Неверно задано число, возможно в нем лишняя запятая";
                        return;
                    }
                    hasDot = true;
                    continue;
                }
                if (str[i] >= '0' && str[i] <= '9') 
                {
                    // Digits after the comma add 10^-cnt each, e.g. "3,25" gives 3 + 0,2 + 0,05.
                    if (!hasDot) val2 = (val2 * 10) + (str[i] - '0');
                    else
                    {
                        cnt++;
                        val2 = val2 + ((str[i] - '0') / (Math.Pow(10,cnt)));
                    }
                }
                else if (i == pos + 1 && str[i] == '-') sign = -1; /* минус сразу после оператора - знак числа */
                else
                {
                    cut_end = i;
                    break;
                }
            }
            if (cut_end < 0) cut_end = str.Length;
            val2 *= sign;
        }


        /**
         * Вспомогательный метод 
         * Ищет позицию закрывающей скобки от указанного начала и возвращает длину выражения
        */
        private static int findLenCloseScope(string str, int begin)
        {
            int cnt = 0; int pos = -1;
            for (int i = begin; i < str.Length; i++)
            {
                if (str[i] == '(') cnt++;
                if (str[i] == ')') cnt--;
                if (cnt == 0)
                {
                    pos = i - begin;
                    break;
                }
            }
            return pos;
        }
    }
}
