/* Stand-in for btm64si.dll, the licence library: every call refuses. Mono loads it as
   libbtm64si.so beside IxvoLio.exe. */

int sEnviromentInitialize(char **szProgramID, char **szTrialOnly, char **szTarget, char **szUseDay)
{
    return 0;
}

int swRegularLicenseCheck2(char **szProgramID)
{
    return 0;
}

int sShowCountDownDialog(char **szProgramID, char **sMode)
{
    return 0;
}
