/* Stand-in for the licence library btm64si.dll, which is not here. Every entry point that the
 * add-in declares refuses: it answers FALSE, so every licence check fails. */

int sEnviromentInitialize(const char *programId, const char *trialOnly, const char *target, const char *useDay) { return 0; }
int swRegularLicenseCheck2(const char *programId) { return 0; }
int sShowCountDownDialog(const char *programId, const char *mode) { return 0; }
int sReturnLicense(const char *programId) { return 0; }
