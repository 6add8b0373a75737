/* placeholder */
int rdsapi2_placeholder(void) { return 0; }
