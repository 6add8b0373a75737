/* placeholder */
int coredll_placeholder(void) { return 0; }
