using System;
using AssMaster;
using ClassLibrary1;
using PXMLPackager3;
using Sweeper;
using ZenvoNix;

// Impute a case: 3 variables, covariances as a lower triangle by rows, -999 marks a missing value.
var sweeper = new Sweeper2(3, new double[] { 4, 2, 3, 1, 0.5, 2 }, new double[] { 1, 2, 3 }, -999);
double[] x = { 3, -999, -999 };
int skipped = sweeper.MakeComplete(x);
Console.WriteLine($"Imputed case: {string.Join(", ", x)} (near-singular pivots skipped: {skipped})");

// Raise the program's error into an XmlOutputter and print the XML.
var xo = new XmlOutputter();
try
{
    uu.terror(string.Format(rr.xr("512_An error occurred while attempting to close the file, {0}"), "data.bin"), xo);
}
catch (QError error)
{
    Console.WriteLine($"QError level {error.QErrorLevel}: {error.ShowReason}");
}
xo.Save(Console.Out);
Console.WriteLine();

// Seeded random draws, and the square-root determinant of a population's covariances.
var generator = new CZenraraRanGen();
generator.Initialize(5489);
Console.WriteLine($"Draws: {generator.NextInt32()} {generator.NextUniform():F6} {generator.NextNormal():F6}");
generator.SpecifyPopulation(new double[] { 4, 2, 3, 1, 0.5, 2 }, new double[] { 1, 2, 3 });
Console.WriteLine($"Square-root determinant: {generator.SqrDeterminant():F6}");
