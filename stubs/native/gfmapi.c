/* placeholder */
int gfmapi_placeholder(void) { return 0; }
