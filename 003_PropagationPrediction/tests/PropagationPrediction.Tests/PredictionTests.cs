using PropagationPrediction;
using Xunit;

public class PredictionTests
{
    [Fact]
    public void ShortPathIsFilledFromTheFrequencyWithoutTheLibrary()
    {
        // FN20aa to FN20ab is a few km: under 70 km at 7 MHz the code skips the prediction library.
        int[,] result = new PredictionClass().PredictPropagation("FN20aa", "FN20ab", 7000.0, new PropagationParameters());
        for (int i = 0; i < 24; i++)
        {
            Assert.Equal(101, result[i, 0]);
            Assert.Equal(101, result[i, 1]);
        }
    }

    [Fact]
    public void LongPathWithoutTheLibraryGivesZerosAndAnError()
    {
        var objPrediction = new PredictionClass();
        Assert.False(objPrediction.LoadDll("/nonexistent/"));
        Assert.Equal("Cannot find dvoa.dll", objPrediction.GetError());
        int[,] result = objPrediction.PredictPropagation("FN20aa", "JO01aa", 14000.0, new PropagationParameters());
        Assert.Equal(0, result[12, 0]);
        Assert.StartsWith("Exception running dvoa.dll", objPrediction.GetError());
    }
}
