using System;
using System.Collections.Generic;
using System.Globalization;
using System.Threading;
using formulaParser;
using Xunit;

/// <summary>Calculate.calc, as Вычислить runs it, under the ru-RU culture the editor is written for.</summary>
public class CalculateTests : IDisposable
{
    private readonly CultureInfo culture = Thread.CurrentThread.CurrentCulture;

    public CalculateTests()
    {
        Thread.CurrentThread.CurrentCulture = new CultureInfo("ru-RU");
    }

    public void Dispose()
    {
        Thread.CurrentThread.CurrentCulture = culture;
    }

    private static double calc(string formula, string expectedError = "", Dictionary<string, double> values = null)
    {
        string error;
        double result = Calculate.calc(formula, values ?? new Dictionary<string, double>(), out error);
        Assert.Equal(expectedError, error);
        return result;
    }

    [Fact]
    public void EvaluatesWithParameterValues()
    {
        Assert.Equal(8.5, calc("x*y+1.5", values: new Dictionary<string, double> { { "x", 2 }, { "y", 3.5 } }), 10);
    }

    [Theory]
    [InlineData("sin(30)", 0.5)]
    [InlineData("cos(60)", 0.5)]
    [InlineData("tan(45)", 1)]
    [InlineData("ctg(45)", 1)]
    [InlineData("arcsin(0,5)", 30)]
    [InlineData("asin(0,5)", 30)]
    [InlineData("arccos(0,5)", 60)]
    [InlineData("acos(0,5)", 60)]
    [InlineData("arctg(1)", 45)]
    [InlineData("atg(1)", 45)]
    [InlineData("arcctg(1)", 45)]
    [InlineData("actg(1)", 45)]
    [InlineData("SIN(90)", 1)]
    public void FunctionsWorkInDegrees(string formula, double expected)
    {
        Assert.Equal(expected, calc(formula), 10);
    }

    [Theory]
    [InlineData("ln(e)", 1)]
    [InlineData("lg(1000)", 3)]
    [InlineData("pi", Math.PI)]
    [InlineData("2*e", 2 * Math.E)]
    [InlineData("(2+3)*4", 20)]
    [InlineData("sin(2*(10+5))", 0.5)]
    public void LogarithmsConstantsAndParentheses(string formula, double expected)
    {
        Assert.Equal(expected, calc(formula), 10);
    }

    /// <summary>'^' first, then '*', '/' and '%', then '+' and '-', each level from the left.</summary>
    [Theory]
    [InlineData("2+3*4^2", 50)]
    [InlineData("7%4+1", 4)]
    [InlineData("8/4/2", 1)]
    [InlineData("8/4*2", 4)]
    [InlineData("8-2-1", 5)]
    [InlineData("1-3-5", -7)]
    [InlineData("2-5", -3)]
    [InlineData("2*(1-3)", -4)]
    public void OperatorsGoInTheirOrder(string formula, double expected)
    {
        Assert.Equal(expected, calc(formula), 10);
    }

    [Theory]
    [InlineData("1,2,5+1", "Неверно задано число, возможно в нем лишняя запятая")]
    [InlineData("2+1,2,5", "Неверно задано число, возможно в нем лишняя запятая")]
    [InlineData("abc", "Ошибка при конвертации")]
    [InlineData("", "Ошибка при конвертации")]
    [InlineData("(2+3", "Не закрыта скобка")]
    public void ReportsWhatIsNoNumber(string formula, string error)
    {
        Assert.Equal(0.0, calc(formula, error));
    }

    [Fact]
    public void WorksUnderACultureWithADecimalPoint()
    {
        Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
        Assert.Equal(1.75, calc("sin(30)+x", values: new Dictionary<string, double> { { "x", 1.25 } }), 10);
    }
}
