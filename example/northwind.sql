-- The example project's database: two tables joined by a foreign key, a view and a stored procedure.
CREATE TABLE customers (
    customer_id serial PRIMARY KEY,
    name varchar(100) NOT NULL,
    city text
);

CREATE TABLE orders (
    order_id serial PRIMARY KEY,
    customer_id integer NOT NULL REFERENCES customers (customer_id),
    ordered_on date NOT NULL,
    total numeric(10, 2)
);

CREATE TABLE products (
    product_id serial PRIMARY KEY,
    name varchar(100) NOT NULL,
    discontinued boolean NOT NULL DEFAULT false
);

CREATE VIEW customer_orders AS
    SELECT c.name, o.order_id, o.ordered_on, o.total
    FROM customers c JOIN orders o ON o.customer_id = c.customer_id;

CREATE PROCEDURE add_customer(customer_name varchar, customer_city text)
LANGUAGE sql AS $$
    INSERT INTO customers (name, city) VALUES (customer_name, customer_city);
$$;
