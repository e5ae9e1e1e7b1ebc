# Stand-in for the CRAN package CircStats (not packaged by Debian): rwrpcauchy as documented there.

# n draws from the wrapped Cauchy distribution with modal angle `location` (radians) and
# concentration rho (0 to 1): Cauchy draws with that location and scale -log(rho), taken modulo
# 2*pi, so every value lies in [0, 2*pi). rho = 0 is the uniform distribution on the circle.
rwrpcauchy <- function(n, location = 0, rho = exp(-1)) {
  if (rho < 0 || rho > 1) stop("rho must be between 0 and 1")
  if (rho == 0) return(runif(n, 0, 2 * pi))
  rcauchy(n, location, -log(rho)) %% (2 * pi)
}
